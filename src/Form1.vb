''' <summary>
''' Connects a native price-checker service to a WinForms log window. The form starts and stops the
''' service in the native library and gives it three callbacks: one for barcodes, one for status
''' reports and one for errors. Strings cross between the two sides as fixed 256-byte,
''' zero-terminated buffers, and two helper routines convert them. For each scanned barcode, the
''' handler fills a URL template from query.sql and fetches a product reply over HTTP. It then
''' writes a name-and-price text back into the terminal's display buffer, and every event is also
''' logged to the form's rtState box.
''' </summary>
Module Module1
    Public Sub Initialize()

    End Sub
    Public Structure DLLString
        ''' <summary>
        ''' Marshaled inline as exactly 256 bytes, so indexes 0 to 255 exist once the native side
        ''' supplies the buffer.
        ''' </summary>
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=256)> Public T As Byte()
    End Structure
    ''' <summary>
    ''' Copies one byte per character, using the ANSI code from Asc, then writes a terminating zero
    ''' right after the text. Input longer than UBound(T) is cut so the zero still fits. With 256
    ''' bytes, a 300-character string keeps 255 characters and T(255) becomes 0, while "AB" gives
    ''' 65, 66, 0.
    ''' </summary>
    Public Sub String2DLLString(ByVal InString As String, ByRef OutString As DLLString)
        Dim i As Integer
        Dim n As Integer

        n = Len(InString)
        If n > UBound(OutString.T) Then n = UBound(OutString.T)
        For i = 0 To n - 1
            OutString.T(i) = Asc(Mid(InString, i + 1, 1))
        Next i
        ' Empty input writes only this zero, which DLLString2String reads back as an empty string.
        OutString.T(n) = 0

    End Sub
    ''' <summary>
    ''' Builds the string byte by byte until the first zero or index 255, so it returns at most 255
    ''' characters and never reads the last byte.
    ''' </summary>
    Public Sub DLLString2String(ByRef InString As DLLString, ByRef OutString As String)
        Dim i As Integer
        OutString = ""
        i = 0
        Do While i < 255 And InString.T(i) > 0
            OutString = OutString & Chr(InString.T(i))
            i = i + 1
        Loop
    End Sub
    Class PriceCheckerHandler

        Public Delegate Sub XBarcodeEvent(ByRef IPAddress As DLLString, ByRef Barcode As DLLString, ByRef TextToDisplay As DLLString, ByRef BeepType As Integer, ByRef DisplayTime As Integer, ByRef TextToPrinter As DLLString)

        Public Delegate Sub XErrorEvent(ByRef AdresIP As DLLString, ByVal TypTransmisji As Integer, ByVal NumerBledu As Integer, ByRef OpisBledu As DLLString)

        Public Delegate Function XStatusEvent(ByRef IPAddress As DLLString, ByVal DisplayType As Integer, ByVal PrinterType As Integer, ByVal Status As Integer, ByRef Version As DLLString) As Integer

        Public Sub BarcodeEvent(ByRef AdresIP As DLLString, ByRef Barcode As DLLString, ByRef TextToDisplay As DLLString, ByRef BeepType As Integer, ByRef DisplayTime As Integer, ByRef TextToPrinter As DLLString)
            Dim Reply As String
            Dim NewBarcode As String
            Dim TextFromSQL As String
            Dim SQLData() As String
            Dim ReplyLines() As String
            Dim NameAndPrice() As String

            ' Display time and beep type are set before any lookup, so they apply to the found
            ' reply and the not-found reply alike.
            DisplayTime = 5
            BeepType = 0
            NewBarcode = ""
            Call DLLString2String(Barcode, NewBarcode)
            Form1.rtState.AppendText("----------" & vbCrLf)
            Form1.rtState.AppendText("Price Checker sent to application " & NewBarcode & " barcode" & vbCrLf)


            TextFromSQL = My.Computer.FileSystem.ReadAllText("query.sql", System.Text.Encoding.UTF8)
            ' Every #COD marker is replaced. Single quotes in the barcode are doubled before the
            ' value is percent-escaped for the URL.
            TextFromSQL = TextFromSQL.Replace("#COD", Uri.EscapeDataString(NewBarcode.Replace("'", "''")))
            ' Lines may end in CRLF, LF or CR. The added LF gives a file of one line an empty
            ' second line.
            SQLData = (TextFromSQL & vbLf).Split(New String() {vbCrLf, vbLf, vbCr}, StringSplitOptions.None)
            ' An unreachable price server or an HTTP error is logged, and the terminal shows the
            ' not-found text.
            Try
                ' After substitution, the first template line is the URL to fetch. The second line
                ' is the text shown when no product is found.
                Reply = (New System.Net.WebClient()).DownloadString(SQLData(0))
            Catch ex As System.Net.WebException
                Form1.rtState.AppendText(ex.Message & vbCrLf)
                Reply = ""
            End Try
            ' An empty reply splits into a single element, so it falls into the not-found branch
            ' below.
            ReplyLines = Reply.Split(vbCr)

            ' At least three CR-separated parts are required, even though only the second is read.
            ' In the not-found case the display gets the template's second line followed by two
            ' line feeds.
            If ReplyLines.Length < 3 Then
                Call String2DLLString(SQLData(1).Trim & vbLf & vbLf, TextToDisplay)
                Exit Sub
            End If


            ' The second line of the reply holds "name|price". The price becomes the second
            ' display line.
            NameAndPrice = ReplyLines(1).Split("|")
            ' A second reply line without "|" yields one part and is treated as not found.
            If NameAndPrice.Length < 2 Then
                Call String2DLLString(SQLData(1).Trim & vbLf & vbLf, TextToDisplay)
                Exit Sub
            End If
            Dim Price As String = NameAndPrice(1)

            ' The name's characters are turned back into bytes with the system's default code
            ' page, and those bytes are read as UTF-8. This way, UTF-8 text that was downloaded
            ' and decoded with the default code page shows its intended characters.
            Dim ProductName As String = System.Text.Encoding.UTF8.GetString(System.Text.Encoding.Default.GetBytes(NameAndPrice(0)))


            ' Padding and then cutting to 19 characters gives a fixed-width first display line.
            ' "Milk" becomes "Milk" plus 15 spaces, and a 30-character name keeps only its first
            ' 19 characters.
            ProductName = ProductName + "                          "
            ProductName = ProductName.Substring(0, 19)


            Call String2DLLString(ProductName & vbLf & Price & vbLf, TextToDisplay)
            Form1.rtState.AppendText("Application sent to Price Checker:  " & Price & vbCrLf)
            Form1.rtState.AppendText("----------" & vbCrLf)

            ' The printer buffer gets only a terminating zero, so it carries no text.
            Call String2DLLString("", TextToPrinter)
        End Sub

        ''' <summary>
        ''' Logs only the native error description, while the address, transmission type and error
        ''' number are not used.
        ''' </summary>
        Public Sub ErrorEvent(ByRef AdresIP As DLLString, ByVal TypTransmisji As Integer, ByVal NumerBledu As Integer, ByRef OpisBledu As DLLString)
            Dim tmp As String
            tmp = ""
            Call DLLString2String(OpisBledu, tmp)
            Form1.rtState.AppendText(tmp & vbCrLf)
        End Sub

        Public Function StatusEvent(ByRef IPAddress As DLLString, ByVal DisplayType As Integer, ByVal PrinterType As Integer, ByVal Status As Integer, ByRef Version As DLLString) As Integer
            Dim tmp As String
            tmp = ""
            Call DLLString2String(IPAddress, tmp)
            Form1.rtState.AppendText("----------" & vbCrLf)
            Form1.rtState.AppendText("Price Checker's number " & tmp & " state:" & vbCrLf)
            Call DLLString2String(Version, tmp)
            Form1.rtState.AppendText("Firmware version: " & tmp & vbCrLf)
            If PrinterType = 1 Then Form1.rtState.AppendText("Price Checker with printer" & vbCrLf)
            ' Only bit 0 of Status is tested, so Status 3 logs WiFi and Status 2 logs LAN.
            If Status And 1 Then Form1.rtState.AppendText("Interface: WiFi" & vbCrLf) Else Form1.rtState.AppendText("Interface: LAN" & vbCrLf)
            Form1.rtState.AppendText("----------" & vbCrLf)

        End Function
    End Class

End Module
Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The handler and its three delegates live in fields for the form's lifetime, so the garbage
    ''' collector keeps them while the native library holds the delegates as callbacks.
    ''' </summary>
    Dim Spr As New PriceCheckerHandler
    Dim DelSubBarcodeEvent As New PriceCheckerHandler.XBarcodeEvent(AddressOf Spr.BarcodeEvent)
    Dim DelSubErrorEvent As New PriceCheckerHandler.XErrorEvent(AddressOf Spr.ErrorEvent)
    Dim DelSubStatusEvent As New PriceCheckerHandler.XStatusEvent(AddressOf Spr.StatusEvent)

    Private Structure MyString
        <VBFixedArray(256)> Public T As Byte()
        Public Sub Initialize()
            ' ReDim T(256) gives an upper bound of 256, that is 257 bytes.
            ReDim Me.T(256)
        End Sub

    End Structure


    Dim IsServiceStarted As Boolean
    Private Declare Function PriceCheckerServiceStarted Lib "spr_lan_vb.dll" (ByRef ErrorNo As Integer, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPStr)> ByRef ErrorDescription As String, ByVal BarcodeService As PriceCheckerHandler.XBarcodeEvent, ByVal StatusService As PriceCheckerHandler.XStatusEvent, ByVal ErrorService As PriceCheckerHandler.XErrorEvent) As Boolean
    Private Declare Sub PriceCheckerServiceStop Lib "spr_lan_vb.dll" ()
    Private Declare Sub StatusRead Lib "spr_lan_vb.dll" (<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPStr)> ByRef AdresIP As String)

    Private Declare Function ZwrocString Lib "spr_lan_vb.dll" (ByRef AuthorName As DLLString) As Integer


    Public Sub New()
        MyBase.New()
        ' The first form built becomes the shared default instance: either the one DefInstance is
        ' creating or the start-up form. The empty Catch swallows reflection failures, such as a
        ' missing entry point.
        If m_vb6FormDefInstance Is Nothing Then
            If m_InitializingDefInstance Then
                m_vb6FormDefInstance = Me
            Else
                Try
                    'For the start-up form, the first instance created is the default instance.
                    If System.Reflection.Assembly.GetExecutingAssembly.EntryPoint.DeclaringType Is Me.[GetType] Then
                        m_vb6FormDefInstance = Me
                    End If
                Catch
                End Try
            End If
        End If
        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    Private Shared m_vb6FormDefInstance As Form1
    Private Shared m_InitializingDefInstance As Boolean
    <STAThread()> _
    Public Shared Sub Main()
        System.Windows.Forms.Application.Run(Form1)
    End Sub
    Public Shared Property DefInstance() As Form1
        Get
            ' A missing or disposed default instance, such as one left after the form closed, is
            ' replaced by a new one. The flag tells the constructor to register that new form as
            ' the default.
            If m_vb6FormDefInstance Is Nothing OrElse m_vb6FormDefInstance.IsDisposed Then
                m_InitializingDefInstance = True
                m_vb6FormDefInstance = New Form1()
                m_InitializingDefInstance = False
            End If
            DefInstance = m_vb6FormDefInstance
        End Get
        Set(ByVal value As Form1)
            m_vb6FormDefInstance = Value
        End Set
    End Property

    Private Sub Command1_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Command1.Click
        Dim ErrorNo As Integer
        Dim ErrorDescription As String

        ' Starts as spaces rather than empty. When ErrorNo is non-zero, whatever the library
        ' leaves in this string is logged.
        ErrorDescription = "                                                                 "

        ' Success is logged according to ErrorNo, while the returned Boolean alone decides whether
        ' Command3 may read a status.
        IsServiceStarted = PriceCheckerServiceStarted(ErrorNo, ErrorDescription, DelSubBarcodeEvent, DelSubStatusEvent, DelSubErrorEvent)
        If ErrorNo = 0 Then
            rtState.AppendText("Price checker service started" & vbCrLf)
        Else
            rtState.AppendText(ErrorDescription & vbCrLf)
        End If
    End Sub

    Private Sub Command2_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Command2.Click
        ' The same stop sequence also runs when the form closes, and both paths clear
        ' IsServiceStarted.
        PriceCheckerServiceStop()
        rtState.AppendText("Price checker service stopped" & vbCrLf)
        IsServiceStarted = False
    End Sub

    Private Sub Command3_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Command3.Click
        Dim AdresIP As String
        AdresIP = TextBox1.Text
        rtState.AppendText("Reading status from Price Checker " & AdresIP & " ..." & vbCrLf)
        ' Without a started service the read is refused and only a message is logged.
        If IsServiceStarted Then
            StatusRead(AdresIP)
        Else
            rtState.AppendText("Service was not started" & vbCrLf)
        End If

    End Sub

    Private Sub Form1_Closed(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Closed
        PriceCheckerServiceStop()
        rtState.AppendText("Price checker service stopped" & vbCrLf)
        IsServiceStarted = False
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' The timer disables itself first, so it starts the service only once, through the same
        ' code as the Command1 button.
        Timer1.Enabled = False
        Command1.PerformClick()
    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub
End Class
