' A stand-in for the Storage Box device, not the device itself: it answers
' GET /reach/<X>/<Y> with 200 OK and prints the position that it reaches; any other path gets
' 404 Not Found. The port is the first argument, 8080 when none is given.
Module Program
    Sub Main(args As String())
        Dim port = If(args.Length > 0, args(0), "8080")
        Dim listener As New Net.HttpListener()
        listener.Prefixes.Add($"http://localhost:{port}/")
        listener.Start()

        Do
            Dim context = listener.GetContext()
            Dim parts = context.Request.Url.AbsolutePath.Split("/"c)
            Dim positionX, positionY As Integer

            If parts.Length = 4 AndAlso parts(1) = "reach" AndAlso Integer.TryParse(parts(2), positionX) AndAlso Integer.TryParse(parts(3), positionY) Then
                Console.WriteLine($"Reaching X {positionX}, Y {positionY}")
                context.Response.StatusCode = 200
            Else
                context.Response.StatusCode = 404
            End If

            context.Response.Close()
        Loop
    End Sub
End Module
