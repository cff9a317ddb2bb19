' Turns a dialer link passed on the command line into a GET request to a local HTTP listener and
' prints the trimmed reply. The listener's port is the first line of port.txt in the application
' folder. callto: and tel: links become an AutoDialRequest with waitresponse=false. clientdialer:
' links are split into name/value pairs and become a dial or disconnect request. Any exception
' prints its message and stack trace, then waits for a key.
Imports System.IO
Module Module1
    Private Function ProcessInput(ByVal s As String) As String
        Return s
    End Function

    ''' <summary>
    ''' Unescaping before escaping keeps input that is already percent-encoded from being encoded
    ''' twice, e.g. "%2B91" becomes "+91" and then "%2B91" again; Nothing gives "".
    ''' </summary>
    Private Function EncodeValue(ByVal s As String) As String
        If s Is Nothing Then Return ""
        Return Uri.EscapeDataString(Uri.UnescapeDataString(s))
    End Function

    Sub Main(ByVal args() As String)
        ' Removes "\bin\debug" case-insensitively, so a debug build looks for port.txt in the
        ' folder above bin\debug.
        Dim appPath As String = Replace(System.AppDomain.CurrentDomain.BaseDirectory, "\bin\debug", "", , , CompareMethod.Text)
        Dim portFilePath As String = appPath & "\port.txt"
        Dim fInfo As FileInfo
        Dim respStr As String
        Dim port As String = ""
        Dim calledFrom As String = ""
        Dim url As String
        Try
            fInfo = New IO.FileInfo(portFilePath)
            If fInfo.Exists Then
                Dim sr As StreamReader = New IO.StreamReader(portFilePath)
                port = sr.ReadLine()
                sr.Close()
            End If

            ' Each argument overwrites the last, so only the final one is used.
            For Each arg As String In args
                calledFrom = ProcessInput(arg)
            Next
            If calledFrom.ToLower.Contains("callto:") Or calledFrom.ToLower.Contains("tel:") Then
                calledFrom = Replace(calledFrom, "/uri:callto:", "", , , CompareMethod.Text).Trim
                calledFrom = Replace(calledFrom, "/uri:tel:", "", , , CompareMethod.Text).Trim
                url = "http://localhost:" & port & "/AutoDialRequest?mobileno=" & EncodeValue(calledFrom) & "&waitresponse=false"
            ElseIf calledFrom.ToLower.Contains("clientdialer:") Then
                calledFrom = Replace(calledFrom, "/uri:clientdialer://autodialrequest/?", "", , , CompareMethod.Text).Trim
                ' With "=" turned into "&", names and values alternate after the split:
                ' "action=dial&mobileno=123&waitresponse=true" gives action, dial, mobileno, 123,
                ' waitresponse, true, so index 1 is the action, 3 the number, 5 waitresponse and 7
                ' callback.
                calledFrom = calledFrom.Replace("=", "&").Trim

                Dim segs() As String = calledFrom.Split("&"c)

                If segs(1).ToLower = "dial" Then
                    ' Six segments means three pairs; eight adds a callback pair.
                    If segs.Count = 6 Then
                        url = "http://localhost:" & port & "/AutoDialRequest?mobileno=" & EncodeValue(segs(3)) & "&waitresponse=" & EncodeValue(segs(5))
                    ElseIf segs.Count = 8 Then
                        url = "http://localhost:" & port & "/AutoDialRequest?mobileno=" & EncodeValue(segs(3)) & "&waitresponse=" & EncodeValue(segs(5)) & "&callback=" & EncodeValue(segs(7))
                    End If
                ElseIf segs(1).ToLower = "disconnect" Then
                    If segs.Count = 6 Then
                        url = "http://localhost:" & port & "/AutoDialDisconnectRequest?mobileno=" & EncodeValue(segs(3)) & "&waitresponse=" & EncodeValue(segs(5))
                    ElseIf segs.Count = 8 Then
                        url = "http://localhost:" & port & "/AutoDialDisconnectRequest?mobileno=" & EncodeValue(segs(3)) & "&waitresponse=" & EncodeValue(segs(5)) & "&callback=" & EncodeValue(segs(7))
                    End If
                End If
            End If
            Dim req As Net.HttpWebRequest = Net.WebRequest.Create(url)
            req.Method = "GET"
            req.AllowAutoRedirect = True
            ' The timeout is in milliseconds, so 50 seconds.
            req.Timeout = 50000
            req.KeepAlive = False
            req.ContentType = "application/x-www-form-urlencoded"
            req.Credentials = Net.CredentialCache.DefaultCredentials
            req.UserAgent = "Mozilla/4.0 (compatible; MSIE 5.01; Windows NT 5.0)"
            ' A failed HTTP status throws a WebException, which the Catch below reports.
            Dim res As Net.HttpWebResponse = req.GetResponse
            Dim stream As IO.Stream = res.GetResponseStream
            Dim reader As StreamReader = New IO.StreamReader(stream)
            respStr = reader.ReadToEnd()
            reader.Close()
            respStr = Trim(respStr)
            Console.WriteLine(respStr)
        Catch ex As Exception
            Console.WriteLine(ex.Message & vbNewLine & ex.StackTrace)
            ' Holds the console open so the error can be read.
            Console.ReadKey()
        End Try
    End Sub

End Module
