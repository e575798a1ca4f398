Imports System.IO
Imports System.Net.Http
Imports System.Net.WebSockets
Imports System.Text
Imports System.Text.Json

''' <summary>Headless Chromium on a page, driven over its DevTools protocol, for what only runs in the browser.</summary>
Public Class Chromium
    Implements IDisposable
    ''' <summary>
    ''' The browser process; Dispose kills it together with its child processes before the profile
    ''' folder it uses is deleted.
    ''' </summary>
    Private ReadOnly mProcess As Process
    Private ReadOnly mSocket As New ClientWebSocket
    ''' <summary>
    ''' A new empty temporary folder is used as the browser profile for each instance, so no state
    ''' carries over from an earlier run; Dispose deletes it.
    ''' </summary>
    Private ReadOnly mProfile As String = Directory.CreateTempSubdirectory().FullName
    ''' <summary>
    ''' The id of the last DevTools request; Evaluate raises it before each send and reads only the
    ''' reply that carries the same id.
    ''' </summary>
    Private mId As Integer

    Public Sub New(url As String)
        ' The debugging port passed here is the same one the loop below polls for its list of
        ' targets.
        mProcess = Process.Start("chromium", {"--headless", "--no-sandbox", "--disable-gpu", "--disable-background-networking", "--disable-component-update",
            "--disable-sync", "--no-first-run", "--remote-debugging-port=9333", "--user-data-dir=" & mProfile, url})
        Dim target As String = Nothing
        Using client As New HttpClient
            ' The browser needs time before it answers on the debugging port, so this tries up to
            ' 100 times, 200 ms apart; the exception filter swallows failures only while i < 100,
            ' so the last failure propagates out of the constructor.
            For i = 1 To 100
                Try
                    Dim pages = JsonDocument.Parse(client.GetStringAsync("http://127.0.0.1:9333/json").Result).RootElement
                    ' First throws while no target of type "page" is listed yet, which the Catch
                    ' treats like a refused connection and retries.
                    target = pages.EnumerateArray().First(Function(p) p.GetProperty("type").GetString() = "page").GetProperty("webSocketDebuggerUrl").GetString()
                    Exit For
                Catch ex As Exception When i < 100
                    Threading.Thread.Sleep(200)
                End Try
            Next
        End Using
        mSocket.ConnectAsync(New Uri(target), Threading.CancellationToken.None).Wait()
        ' Tests call fpSpreadSelect through Evaluate, so the constructor returns only once the
        ' page has loaded and that function is defined.
        WaitFor("document.readyState == 'complete' && typeof fpSpreadSelect == 'function'")
    End Sub

    ''' <summary>The value of a JavaScript expression in the page, as text.</summary>
    Public Function Evaluate(expression As String) As String
        mId += 1
        ' returnByValue asks for the result itself rather than a remote object handle, so the
        ' reply's result.result.value holds the plain value.
        Dim request = JsonSerializer.Serialize(New With {.id = mId, .method = "Runtime.evaluate", .params = New With {.expression = expression, .returnByValue = True}})
        mSocket.SendAsync(Encoding.UTF8.GetBytes(request), WebSocketMessageType.Text, True, Threading.CancellationToken.None).Wait()
        Do
            Dim buffer(1 << 20) As Byte
            Dim count = 0
            Dim result As WebSocketReceiveResult
            Do
                ' A reply may arrive in several frames; each frame is written after the bytes
                ' already received, until EndOfMessage.
                result = mSocket.ReceiveAsync(New ArraySegment(Of Byte)(buffer, count, buffer.Length - count), Threading.CancellationToken.None).Result
                count += result.Count
            Loop Until result.EndOfMessage
            Dim answer = JsonDocument.Parse(Encoding.UTF8.GetString(buffer, 0, count)).RootElement
            Dim id As JsonElement
            ' Messages without this request's id, such as protocol events, are skipped and the
            ' loop reads the next one.
            If answer.TryGetProperty("id", id) AndAlso id.GetInt32() = mId Then
                Dim value As JsonElement
                Return If(answer.GetProperty("result").GetProperty("result").TryGetProperty("value", value), value.ToString(), "")
            End If
        Loop
    End Function

    Public Sub WaitFor(condition As String)
        For i = 1 To 100
            ' Wrapping the condition in String() turns a boolean true into the text "true", which
            ' is the only reply that ends the wait.
            If Evaluate("String(" & condition & ")") = "true" Then Return
            Threading.Thread.Sleep(200)
        Next
        Assert.Fail("The page never came to: " & condition)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mSocket.Dispose()
        ' WaitForExit comes before Directory.Delete so the profile folder is no longer in use by
        ' the process when it is removed.
        mProcess.Kill(True)
        mProcess.WaitForExit()
        Directory.Delete(mProfile, True)
    End Sub
End Class
