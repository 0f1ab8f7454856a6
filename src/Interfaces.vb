''' <summary>
''' Declares three contracts: timed work attached to a vehicle, writing a train's headers and body
''' into file lines, and choosing where a car goes after it loads or unloads.
''' </summary>
Public Interface ITimedActivity
    Property Vehicle As Vehicle
    Property Duration As Single
    Property CompletionTime As Single

    Sub CompleteActivity()
    Sub CopyTo(ByVal veh As Vehicle)
    Sub Cancel()
    Function ExportToString() As String
    ''' <summary>
    ''' The remaining time is returned in whole seconds, while Duration and CompletionTime are
    ''' Single values.
    ''' </summary>
    Function GetSecondsUntilComplete() As Integer
End Interface

''' <summary>
''' All four members are Subs that take the caller's fileLines list, so any text they produce
''' reaches the caller through that list.
''' </summary>
Public Interface ITrainFileFormatter
    Sub WriteWagFileHeaderForTrain(ByVal trn As Train, ByVal trainID As String, ByVal fileLines As List(Of String))
    Sub WriteTrainFileHeader(ByVal trn As Train, ByVal exitNumber As Integer, ByVal versionHeader As String, ByVal fileLines As List(Of String))
    Sub WriteTrainHeader(ByVal trn As Train, ByVal exitNumber As Integer, ByVal fileLines As List(Of String))
    Sub WriteTrainToString(ByVal trn As Train, ByVal saveAsTR1 As Boolean, ByVal fileLines As List(Of String), Optional ByVal selectedVehicle As Vehicle = Nothing, Optional ByVal selectedAtFront As Boolean = False)
End Interface

''' <summary>
''' On load the router also gets the car's last load location, while on unload it gets only the car.
''' </summary>
Public Interface ICarRouter
    Function RouteCarOnLoad(ByVal c As Car, ByVal lastLoadLocation As CarDestination) As LoadOrUnloadDestination
    Function RouteCarOnUnload(ByVal c As Car) As LoadOrUnloadDestination
End Interface
