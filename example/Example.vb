' A host program: prints the mileage and then the travel time between the two locations given as
' its arguments. App.config says where the Distance Matrix service is.
Module Example

  Sub Main(args As String())
    Dim functions As New GoogleAPIs.FunctionLib()
    functions.Init()
    Console.WriteLine(functions.GetMileageFromLocations(args(0), args(1)))
    Console.WriteLine(functions.GetTimeFromLocations(args(0), args(1)))
  End Sub

End Module
