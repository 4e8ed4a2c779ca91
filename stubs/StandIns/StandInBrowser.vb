' Stand-in for the user's web browser (see stubs/README.md).
Imports System.Net.Http

''' <summary>
''' Stand-in for the user's web browser, which this machine lacks: it fetches the URL and follows
''' redirects as a browser would, then reports where it ended.
''' </summary>
Public Module StandInBrowser
    Public Async Function Open(url As String) As Task(Of Integer)
        Console.Error.WriteLine("Stand-in browser opens " & url)
        Try
            Using client As New HttpClient() With {.Timeout = TimeSpan.FromSeconds(30)}
                Using response = Await client.GetAsync(url)
                    Console.Error.WriteLine($"Stand-in browser shows {response.RequestMessage.RequestUri} ({CInt(response.StatusCode)})")
                    Return 0
                End Using
            End Using
        Catch ex As Exception When TypeOf ex Is HttpRequestException OrElse TypeOf ex Is TaskCanceledException
            Console.Error.WriteLine("Stand-in browser could not load the page: " & ex.Message)
            Return 1
        End Try
    End Function
End Module
