' Stand-in for the shop's SQL-over-HTTP price server: it answers a GET on 127.0.0.1 by running the
' SQL in the URL's query on an in-memory SQLite database loaded from products.sql. The reply, in
' UTF-8, has the column names joined by "|" on its first line, then each row joined by "|", every
' line ended by CR. Usage: mono PriceServer.exe [--port 8081]
Module PriceServer
    Sub Main(args() As String)
        Dim port = If(args.Length > 1 AndAlso args(0) = "--port", args(1), "8081")
        Dim db As New SqliteConnection("Data Source=:memory:")
        db.Open()
        Using load As New SqliteCommand(IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "products.sql")), db)
            load.ExecuteNonQuery()
        End Using
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Console.WriteLine("Price server listening on port " & port)
        Do
            Dim context = listener.GetContext()
            Dim reply As New StringBuilder()
            Try
                Using query As New SqliteCommand(Uri.UnescapeDataString(context.Request.Url.Query.TrimStart("?"c)), db)
                    Using reader = query.ExecuteReader()
                        Dim fields(reader.FieldCount - 1) As String
                        For i = 0 To reader.FieldCount - 1
                            fields(i) = reader.GetName(i)
                        Next
                        reply.Append(String.Join("|", fields) & vbCr)
                        Do While reader.Read()
                            For i = 0 To reader.FieldCount - 1
                                fields(i) = Convert.ToString(reader.GetValue(i), Globalization.CultureInfo.InvariantCulture)
                            Next
                            reply.Append(String.Join("|", fields) & vbCr)
                        Loop
                    End Using
                End Using
            Catch e As SqliteException
                context.Response.StatusCode = 400
                reply.Append(e.Message)
            End Try
            Dim body = Encoding.UTF8.GetBytes(reply.ToString())
            context.Response.OutputStream.Write(body, 0, body.Length)
            context.Response.Close()
        Loop
    End Sub
End Module
