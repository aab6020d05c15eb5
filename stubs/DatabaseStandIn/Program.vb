' Stand-in for the product database: starts the remote-connection web service that answers the
' library's stored-procedure calls from an in-memory store (see ProcedureStore and Server).
'
'   mono DatabaseStandIn.exe [--port 4755] [--compression] [--data <folder>] [--feedback <folder>]
Module Program

    Function Main(ByVal args() As String) As Integer
        Dim port As Integer = 4755
        Dim compression As Boolean = False
        Dim dataFolder As String = Nothing
        Dim feedbackFolder As String = IO.Path.Combine(IO.Path.GetTempPath(), "velvetra-feedback")
        Dim i As Integer = 0
        While i < args.Length
            Select Case args(i)
                Case "--port" : i += 1 : port = CInt(args(i))
                Case "--compression" : compression = True
                Case "--data" : i += 1 : dataFolder = args(i)
                Case "--feedback" : i += 1 : feedbackFolder = args(i)
                Case Else
                    Console.Error.WriteLine("usage: DatabaseStandIn.exe [--port n] [--compression] [--data folder] [--feedback folder]")
                    Return 2
            End Select
            i += 1
        End While

        Dim standIn As New Server(port, compression, feedbackFolder)
        If dataFolder IsNot Nothing Then standIn.Store.LoadFolder(dataFolder)
        standIn.Start()
        Console.WriteLine("Database stand-in serving " & standIn.Url & " (compression " & compression.ToString().ToLower() & ")")
        Console.WriteLine("Feedback service at " & standIn.FeedbackUrl & ", kept in " & feedbackFolder)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
        Return 0
    End Function

End Module
