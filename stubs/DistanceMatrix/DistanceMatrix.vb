' A stand-in for Google's Distance Matrix web service, which can't be reached here. It answers
' GET .../json?units=imperial&origins=A&destinations=B&key=K on http://127.0.0.1:PORT/ in the
' service's JSON layout. Locations are "latitude,longitude" in decimal degrees: the distance is
' the great-circle one and the time that at an even 60 mph. Run: DistanceMatrix.exe PORT KEY
Public Module Server

  Sub Main(args As String())
    Start(CInt(args(0)), args(1))
    Threading.Thread.Sleep(Threading.Timeout.Infinite)
  End Sub

  ''' <summary>
  ''' Serves on a background thread until the process ends; returns once it listens.
  ''' </summary>
  Public Sub Start(port As Integer, key As String)
    Dim listener As New HttpListener()
    listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
    listener.Start()
    Dim serving As New Threading.Thread(
      Sub()
        Do
          Dim context As HttpListenerContext = listener.GetContext()
          Dim reply As Byte() = Text.Encoding.UTF8.GetBytes(Answer(context.Request.QueryString, key))
          context.Response.ContentType = "application/json; charset=UTF-8"
          context.Response.OutputStream.Write(reply, 0, reply.Length)
          context.Response.Close()
        Loop
      End Sub)
    serving.IsBackground = True
    serving.Start()
  End Sub

  Private Function Answer(query As Specialized.NameValueCollection, key As String) As String
    If (query("key") <> key) Then
      Return "{""error_message"": ""The provided API key is invalid."", ""rows"": [], ""status"": ""REQUEST_DENIED""}"
    End If
    Dim origin As String = query("origins"), destination As String = query("destinations")
    Dim a As Double() = Place(origin), b As Double() = Place(destination)
    Dim element As String = "{""status"": ""NOT_FOUND""}"
    If (a IsNot Nothing AndAlso b IsNot Nothing) Then
      ' Haversine, on an earth of radius 3958.8 miles.
      Dim r As Double = Math.PI / 180
      Dim h As Double = Math.Sin((b(0) - a(0)) * r / 2) ^ 2 + Math.Cos(a(0) * r) * Math.Cos(b(0) * r) * Math.Sin((b(1) - a(1)) * r / 2) ^ 2
      Dim miles As Double = 2 * 3958.8 * Math.Asin(Math.Sqrt(h))
      Dim minutes As Integer = CInt(Math.Round(miles))
      Dim time As String = If(minutes < 60, minutes & " mins", (minutes \ 60) & " hours " & (minutes Mod 60) & " mins")
      ' As the service does: under a tenth of a mile in feet, and thousands with a comma.
      Dim distance As String = If(miles < 0.1, (miles * 5280).ToString("0", CultureInfo.InvariantCulture) & " ft", miles.ToString("#,##0.0", CultureInfo.InvariantCulture) & " mi")
      element = "{""distance"": {""text"": """ & distance & """}, ""duration"": {""text"": """ & time & """}, ""status"": ""OK""}"
    End If
    Return "{""destination_addresses"": [" & Quote(destination) & "], ""origin_addresses"": [" & Quote(origin) & "], ""rows"": [{""elements"": [" & element & "]}], ""status"": ""OK""}"
  End Function

  ' "latitude,longitude" as two numbers, or Nothing when the text isn't such a pair.
  Private Function Place(location As String) As Double()
    Dim parts As String() = If(location, "").Split(","c)
    Dim latitude, longitude As Double
    If (parts.Length = 2 AndAlso Double.TryParse(parts(0), NumberStyles.Float, CultureInfo.InvariantCulture, latitude) AndAlso Double.TryParse(parts(1), NumberStyles.Float, CultureInfo.InvariantCulture, longitude)) Then
      Return {latitude, longitude}
    End If
    Return Nothing
  End Function

  Private Function Quote(value As String) As String
    Return """" & If(value, "").Replace("\", "\\").Replace("""", "\""") & """"
  End Function

End Module
