''' <summary>
''' Judges whether a host or URL is reachable by probing it ten times in a row and taking a vote.
''' Ping counts ICMP echo replies through pingHit, and www counts completed web requests through
''' urlHit; each probe adds 1 on success and 0 on failure.
''' </summary>
Module modPing

    Public Function Ping(ByVal strComputer As String)
        Dim pingScore As Integer = 0

        'Ping Host
        pingScore = pingScore + pingHit(strComputer)
        pingScore = pingScore + pingHit(strComputer)
        pingScore = pingScore + pingHit(strComputer)
        pingScore = pingScore + pingHit(strComputer)
        pingScore = pingScore + pingHit(strComputer)

        pingScore = pingScore + pingHit(strComputer)
        pingScore = pingScore + pingHit(strComputer)
        pingScore = pingScore + pingHit(strComputer)
        pingScore = pingScore + pingHit(strComputer)
        pingScore = pingScore + pingHit(strComputer)

        ' More than 4 of 10 is needed, so an even split still counts as up: a score of 5 returns
        ' True, a score of 4 returns False.
        If pingScore > 4 Then
            Return True
        Else
            Return False
        End If
    End Function
    Public Function www(hyperlink As String)
        Dim pingScore As Integer = 0

        'Request URL
        pingScore = pingScore + urlHit(hyperlink)
        pingScore = pingScore + urlHit(hyperlink)
        pingScore = pingScore + urlHit(hyperlink)
        pingScore = pingScore + urlHit(hyperlink)
        pingScore = pingScore + urlHit(hyperlink)

        pingScore = pingScore + urlHit(hyperlink)
        pingScore = pingScore + urlHit(hyperlink)
        pingScore = pingScore + urlHit(hyperlink)
        pingScore = pingScore + urlHit(hyperlink)
        pingScore = pingScore + urlHit(hyperlink)

        ' Same threshold as Ping: at least five of the ten requests must complete.
        If pingScore > 4 Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Function pingHit(ByVal strComputer As String)
        If (My.Computer.Network.Ping(strComputer)) Then
            Return 1
        Else
            Return 0
        End If


    End Function

    Private Function urlHit(ByVal hyperlink)
        Dim request As System.Net.WebRequest

        ' Create a Uri
        request = System.Net.WebRequest.Create(New Uri(hyperlink))

        Dim resp As System.Net.WebResponse

        ' Any exception from GetResponse, including an error status, scores 0; a malformed address
        ' throws from the Uri constructor above, before this Try.
        Try

            resp = request.GetResponse()

            resp.Close()
            request = Nothing
            Return 1
        Catch ex As Exception
            ' An error status such as 404 still carries a response, which holds its connection until closed.
            Dim failed As System.Net.WebException = TryCast(ex, System.Net.WebException)
            If failed IsNot Nothing AndAlso failed.Response IsNot Nothing Then failed.Response.Close()
            request = Nothing
            Return 0
        End Try
    End Function

End Module
