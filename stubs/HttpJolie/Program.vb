' A stand-in for HTTPJolie, the HTTP service of the collection program, which cannot be had here.
' Start: mono stubs/HttpJolie/bin/Debug/net48/HttpJolie.exe <collection.xml> <port> [version]
Module Program

	Sub Main(args As String())
		If args.Length < 2 Then
			Console.WriteLine("Usage: HttpJolie.exe <collection.xml> <port> [version]")
			Environment.Exit(1)
		End If

		Dim Server As New HttpJolieServer(args(0), CInt(args(1)), If(args.Length > 2, args(2), "1.61"))
		Server.Start()
		Console.WriteLine($"HttpJolie stand-in serving {args(0)} on http://127.0.0.1:{args(1)}/ (Ctrl+C stops it)")
		Threading.Thread.Sleep(Threading.Timeout.Infinite)
	End Sub

End Module
