' Init reads and writes api.key in the working folder, and the tests share My.Settings.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Checks FunctionLib against the Distance Matrix server module, which runs in this process on a
''' loopback port and accepts the key "test-key". xUnit builds a new instance for each test, so each
''' test gets a fresh temporary working folder, My.Settings pointed at that server, and its own
''' shown count. Tests that expect message boxes run the call through CloseMessages and then check
''' shown.
''' </summary>
Public Class FunctionLibTests

  Private Const Key As String = "test-key"
  Private Const Chicago As String = "41.8781,-87.6298", OHare As String = "41.9742,-87.9073"
  Private Shared ReadOnly StandIn As String = StartStandIn()
  Private ReadOnly functions As New FunctionLib()
  Private shown As Integer

  Public Sub New()
    ' The current directory is process-wide, so tests share it; this is why parallel runs are
    ' disabled.
    Environment.CurrentDirectory = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    Global.GoogleAPIs.My.MySettings.Default("DistanceMatrixUrl") = StandIn
  End Sub

  ' The Distance Matrix stand-in, in this process on a free loopback port; returns its address.
  Private Shared Function StartStandIn() As String
    ' Port 0 makes the OS pick a free port; the probe is stopped so that the server can bind to
    ' that port.
    Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
    probe.Start()
    Dim port As Integer = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
    probe.Stop()
    DistanceMatrix.Server.Start(port, Key)
    Return "http://127.0.0.1:" & port & "/maps/api/distancematrix/json"
  End Function

  ' Runs act while a timer on this thread closes the message boxes that it shows, and counts them.
  Private Sub CloseMessages(act As Action)
    ' A WinForms timer ticks only while this thread pumps messages, which happens inside the modal
    ' loop of a message box shown by act. Each tick closes every open form and adds one to shown
    ' for each.
    Using timer As New Timer() With {.Interval = 100}
      AddHandler timer.Tick,
        Sub()
          For Each box As Form In Application.OpenForms.Cast(Of Form).ToArray()
            box.Close()
            shown += 1
          Next
        End Sub
      timer.Start()
      act()
    End Using
  End Sub

  <Fact>
  Public Sub InitWritesThePlaceholderKeyOrShowsWhyItFailed()
    Assert.True(functions.Init())
    Assert.Equal("YOUR_API_KEY", File.ReadAllText("api.key"))

    File.Delete("api.key")
    Directory.CreateDirectory("api.key")
    Dim result As Boolean = True
    ' A folder named api.key stands where Init expects the file, so Init shows one message and
    ' returns False.
    CloseMessages(Sub() result = New FunctionLib().Init())
    Assert.False(result)
    Assert.Equal(1, shown)
  End Sub

  <Fact>
  Public Sub GetJsonValueFindsTheNthValueOfAName()
    Dim reply As String = "{""rows"": [{""elements"": [{""distance"": {""text"": ""15.7 mi""}, ""duration"": {""text"": ""16 mins""}, ""status"": ""OK""}]}]}"
    ' The name matches regardless of case, and spaces are removed from the value: "15.7 mi"
    ' becomes "15.7mi".
    Assert.Equal("15.7mi", functions.GetJsonValue(reply, "Text"))
    Assert.Equal("16mins", functions.GetJsonValue(reply, "text", 1))
    ' Only two "text" values exist, so index 2 shows one message and then throws.
    Assert.Throws(Of Exception)(Sub() CloseMessages(Sub() functions.GetJsonValue(reply, "text", 2)))
    Assert.Equal(1, shown)
  End Sub

  <Fact>
  Public Sub TextCleanersRemoveTheirKindOfCharacter()
    Assert.Equal("1.5 ", functions.RemoveStringLetters("1.5 mi"))
    Assert.Equal(".mi", functions.RemoveStringNumbers("1.5mi"))
    Assert.Equal("a1B", functions.RemoveStringSymbols("a ""1"",-B!"))
    Assert.Equal("a b:1", functions.RemoveIllegalCharacters("a" & vbTab & " b:é1" & vbLf))
  End Sub

  <Fact>
  Public Sub FormatUrlMileageAsksTheSettingsService()
    functions.Init()
    Assert.Equal(StandIn & "?units=imperial&origins=Chicago+IL&destinations=Oak+Park&key=K", functions.FormatUrlMileage("Chicago IL", "Oak Park", "K"))
  End Sub

  <Fact>
  Public Sub CallsBeforeInitShowAMessageAndReturnNothing()
    CloseMessages(
      Sub()
        Assert.Null(functions.FormatUrlMileage(Chicago, OHare, Key))
        ' Before Init, each of the three calls shows one message; mileage falls back to 0 and the
        ' other two return Nothing.
        Assert.Equal(0D, functions.GetMileageFromLocations(Chicago, OHare))
        Assert.Null(functions.GetTimeFromLocations(Chicago, OHare))
      End Sub)
    Assert.Equal(3, shown)
  End Sub

  <Fact>
  Public Sub MileageAndTimeComeFromTheServiceWithTheKeyInApiKey()
    File.WriteAllText("api.key", Key)
    functions.Init()
    ' Chicago to O'Hare is about 15.7 great-circle miles, which the server rounds to 16 minutes at
    ' 60 mph.
    Assert.Equal(15.7D, functions.GetMileageFromLocations(Chicago, OHare))
    Assert.Equal("16mins", functions.GetTimeFromLocations(Chicago, OHare))
    ' The service writes 1,742.3 mi for Los Angeles and 365 ft for a point a block north.
    Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
    ' Under de-DE the comma is the decimal separator, yet "1,742.3 mi" must still give 1742.3 and
    ' "365 ft" must give 365/5280 miles.
    Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
    Try
      Assert.Equal(1742.3D, functions.GetMileageFromLocations(Chicago, "34.0522,-118.2437"))
      Assert.Equal(365D / 5280, functions.GetMileageFromLocations(Chicago, "41.8791,-87.6298"))
    Finally
      Threading.Thread.CurrentThread.CurrentCulture = culture
    End Try
  End Sub

  <Fact>
  Public Sub GetRawJSONReturnsTheReply()
    Assert.Equal("{""error_message"": ""The provided API key is invalid."", ""rows"": [], ""status"": ""REQUEST_DENIED""}", functions.GetRawJSON(StandIn & "?key=wrong"))
  End Sub

  <Fact>
  Public Sub RefusedRequestsShowAMessageAndThrow()
    functions.Init()
    ' Init writes the placeholder key, which the server answers with REQUEST_DENIED.
    Assert.Throws(Of Exception)(Sub() CloseMessages(Sub() functions.GetMileageFromLocations(Chicago, OHare)))
    Assert.Equal(1, shown)

    File.WriteAllText("api.key", Key)
    functions.Init()
    ' "Chicago IL" is not a latitude,longitude pair, so the server marks the element NOT_FOUND.
    Assert.Throws(Of Exception)(Sub() CloseMessages(Sub() functions.GetTimeFromLocations("Chicago IL", OHare)))
    Assert.Equal(2, shown)
  End Sub

End Class
