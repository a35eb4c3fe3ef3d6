' Stand-in for the price checker device: it sits at its own loopback address on port SPR_LAN_PORT,
' answers the service's STATUS from its settings, sends each line of its standard input as a
' scanned barcode and prints each answer as the device would show it.
' Usage: mono PriceChecker.exe [--ip 127.0.0.2] [--printer] [--wifi] [--version V]

Module PriceChecker
    Dim Answered As New AutoResetEvent(False)

    Sub Main(args() As String)
        Dim ip = "127.0.0.2", version = "1.0", printer = 0, status = 0
        For i = 0 To args.Length - 1
            Select Case args(i)
                Case "--ip" : i += 1 : ip = args(i)
                Case "--version" : i += 1 : version = args(i)
                Case "--printer" : printer = 1
                Case "--wifi" : status = 1
            End Select
        Next
        Dim port = CInt(If(Environment.GetEnvironmentVariable("SPR_LAN_PORT"), "4001"))
        Dim udp As New UdpClient(New IPEndPoint(IPAddress.Parse(ip), port))
        Dim service As New IPEndPoint(IPAddress.Loopback, port)
        Dim listener As New Thread(
            Sub()
                Do
                    Dim from As IPEndPoint = Nothing
                    Dim parts = Encoding.UTF8.GetString(udp.Receive(from)).Split(ChrW(0))
                    If parts(0) = "STATUS" Then
                        Dim answer = Encoding.UTF8.GetBytes("STATUS 1 " & printer & " " & status & " " & version)
                        udp.Send(answer, answer.Length, from)
                    ElseIf parts(0).StartsWith("ANSWER ") Then
                        Dim header = parts(0).Split(" "c)
                        Console.Write(parts(1).Replace(vbLf, Environment.NewLine))
                        Console.WriteLine("[beep " & header(1) & ", " & header(2) & " s]")
                        If parts.Length > 2 Then Console.WriteLine("Printer: " & parts(2))
                        Answered.Set()
                    End If
                Loop
            End Sub)
        listener.IsBackground = True
        listener.Start()
        Dim line = Console.ReadLine()
        Do While line IsNot Nothing
            Dim scan = Encoding.UTF8.GetBytes("SCAN " & line)
            udp.Send(scan, scan.Length, service)
            If Not Answered.WaitOne(3000) Then Console.WriteLine("[no answer]")
            line = Console.ReadLine()
        Loop
    End Sub
End Module
