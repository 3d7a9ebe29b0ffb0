Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions

Public Class FunctionLib

  Private GoogleAPIKey As String = "YOUR_API_KEY"
  Private HasInit As Boolean = False

  ''' <summary>
  ''' Grab the mileage from two locations using the Google Maps API
  ''' </summary>
  ''' <returns>The mileage in decimal form (ie: 1.5 = 1 and 1/2 miles)</returns>
  ''' <remarks>Calls must have been made to Init() first.</remarks>
  Public Function GetMileageFromLocations(fromLocation As String, toLocation As String) As Decimal
    If (Me.HasInit) Then
      Dim json As String
      Dim returnValue As Decimal = -1
      json = RemoveIllegalCharacters(GetRawJSON(FormatUrlMileage(fromLocation, toLocation, GoogleAPIKey)))
      ' The first "text" is the distance, e.g. 1.5mi, which becomes 1.5 once the letters are
      ' stripped; one in feet, e.g. 365ft, is turned into miles.
      Dim distance As String = GetJsonValue(json, "text")
      returnValue = Decimal.Parse(RemoveStringLetters(distance), NumberStyles.Number, CultureInfo.InvariantCulture)
      If (distance.EndsWith("ft")) Then returnValue /= 5280
      Return returnValue
    Else
      MsgBox("Please call Init() before running API calls.")
     ' Nothing converts to 0 for a Decimal, so callers get 0 here rather than -1.
     Return Nothing
    End If
  End Function

  ''' <summary>
  ''' Grab the time between two locations using the Google Maps API
  ''' </summary>
  ''' <returns>The travel time as a string</returns>
  ''' <remarks>Calls must have been made to Init() first.</remarks>
  Public Function GetTimeFromLocations(fromLocation As String, toLocation As String) As String
    If (Me.HasInit) Then
      ' In a Distance Matrix element the distance comes before the duration, so skipping one
      ' "text" yields the duration, e.g. 25mins, with its spaces removed.
      Return GetJsonValue(RemoveIllegalCharacters(GetRawJSON(FormatUrlMileage(fromLocation, toLocation, GoogleAPIKey))), "text", 1)
    Else
      MsgBox("Please call Init() before running API calls.")
      Return Nothing
    End If
  End Function

  ''' <summary>
  ''' Grab the first name-value pair from a JSON file via string scraping
  ''' (NOTE: Does not support objects.)
  ''' </summary>
  ''' <returns>The value for the given name</returns>
  Public Function GetJsonValue(jsonText As String, name As String, Optional skipCount As Integer = 0) As String
    ' Flatten the reply so each name:value pair sits on its own line. Commas outside quoted values
    ' and braces become line breaks, and quotes, spaces and brackets go, so {"text": "1,234.5 mi"}
    ' becomes text:1,234.5mi.
    jsonText = Regex.Replace(jsonText, """(\\.|[^""\\])*""|,", Function(found) If(found.Value = ",", Environment.NewLine, found.Value)).Replace(" ", "").Replace(Chr(34), "").Replace("[", "").Replace("]", "").Replace("{", Environment.NewLine).Replace("}", "")
    Dim dataFound As Boolean = False
    For Each line As String In jsonText.Split(Environment.NewLine)
      If (line.Contains(":")) Then
        ' Names are compared ignoring case and any character outside letters, digits and the
        ' listed symbols.
        If (RemoveIllegalCharacters(line.Split(":").First.ToLower) = RemoveIllegalCharacters(name.ToLower)) Then
          ' skipCount is the number of matching names to pass over: 0 returns the first match and
          ' 1 returns the second.
          If (skipCount = 0) Then
            jsonText = line.Split(":").Last
            dataFound = True
            Exit For
          Else
            skipCount -= 1
          End If
        End If
      End If
    Next

    If (dataFound) Then
      Return jsonText
    Else
      MsgBox("'" + name + "' was not found in the supplied JSON.")
      Throw New Exception("JSON data not found.")
    End If

  End Function

  ''' <summary>
  ''' Remove all letters from a given string
  ''' </summary>
  ''' <returns>A string containing no letters</returns>
  Public Function RemoveStringLetters(original As String) As String
    Dim letters As String = "abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ"
    For Each letter As Char In letters
      original = original.Replace(letter, "")
    Next
    Return original
  End Function

  ''' <summary>
  ''' Remove all numbers from a given string
  ''' </summary>
  ''' <returns>A string containing no numbers</returns>
  Public Function RemoveStringNumbers(original As String) As String
    Dim numbers As String = "1234567890"
    For Each number As Char In numbers
      original = original.Replace(number, "")
    Next
    Return original
  End Function

  ''' <summary>
  ''' Remove all non-standard symbols from a given string
  ''' </summary>
  ''' <returns>A string containing no non-standard symbols</returns>
  Public Function RemoveStringSymbols(original As String) As String
    Dim symbols As String = "~!@#$%^&*()_+`-={}|[]\:;'<>?,./ " + Chr(34)
    For Each symbol As Char In symbols
      original = original.Replace(symbol, "")
    Next
    Return original
  End Function

  ''' <summary>
  ''' Remove any characters that are not letters, numbers, or standard symbols from a given string
  ''' </summary>
  ''' <returns>A string containing only letters, numbers, and standard symbols</returns>
  Public Function RemoveIllegalCharacters(dirty As String) As String
    ' Stripping every allowed character leaves only the disallowed ones, which are then removed
    ' from the input. For example, "a" + Tab + "b" becomes "ab".
    Dim filthy As String = RemoveStringLetters(RemoveStringNumbers(RemoveStringSymbols(dirty)))
    For Each nasty As Char In filthy
      dirty = dirty.Replace(nasty, "")
    Next
    Return dirty
  End Function

  ''' <summary>
  ''' Formats the str param for the mileage REST url.
  ''' </summary>
  ''' <returns>A valid mileage REST url</returns>
  Public Function FormatUrlMileage(fromAddr As String, toAddr As String, apiKey As String) As String
    If (Me.HasInit) Then
      ' Only spaces are encoded, as "+".
      Return (My.Settings.DistanceMatrixUrl + "?units=imperial&origins=" + fromAddr + "&destinations=" + toAddr + "&key=" + apiKey).Replace(" ", "+")
    Else
      MsgBox("Please call Init() before running API calls.")
      Return Nothing
    End If
  End Function

  ''' <summary>
  ''' Download the raw JSON from the supplied URL
  ''' </summary>
  ''' <returns>The raw JSON</returns>
  Public Function GetRawJSON(url) As String
    Dim wc As WebClient = New WebClient()
    wc.Encoding = Encoding.UTF8
    Return wc.DownloadString(url)
  End Function

  ''' <summary>
  ''' Starts the FunctionLib class. Must be called before running API calls.
  ''' </summary>
  ''' <returns>True if successful, false otherwise.</returns>
  Public Function Init() As Boolean
    Try
      ' The path is relative to the working directory. If the file is missing, the placeholder key
      ' is written and the init still succeeds.
      If (File.Exists("api.key")) Then
        GoogleAPIKey = File.ReadAllText("api.key")
      Else
        File.WriteAllText("api.key", GoogleAPIKey)
      End If
      HasInit = True
      Return True
    Catch ex As Exception
      MsgBox(ex.Message)
      Return False
    End Try
  End Function

End Class
