''' <summary>
''' Groups the cars of one articulated unit so that loading, routing and repair are decided for the
''' set as a whole.
''' </summary>
Public Class ArticulatedCarset

    Public ReadOnly Property Vehicles As New List(Of Vehicle)
    Public Property ArticLength As Integer = 0
    Public Property ReportingMark As String = ""
    ''' <summary>
    ''' Only MarkCarsetCompleted sets this, and after that AddCar throws.
    ''' </summary>
    Public ReadOnly Property IsCompleted As Boolean = False ' once set to true, it will not be set again

    ''' <summary>
    ''' One damaged or home-for-repair car makes the whole set unloadable.
    ''' </summary>
    Public ReadOnly Property CanLoad As Boolean
        Get
            For Each c As Vehicle In Vehicles
                If c.IsDamaged Or c.IsHomeForRepair Then
                    Return False
                End If
            Next

            Return True
        End Get
    End Property

    ' Base parameter of carset is leading car in carset. If one of constituent cars set as constituent, constructor will call addcar
    ' function to add basecar to Vehicle list.
    Public Sub New(veh As Vehicle)
        ArticLength = veh.ArticUnitLength
        AddCar(veh)
    End Sub

    Public Sub AddCar(veh As Vehicle)
        If IsCompleted Then
            Throw New Exception("Attempted to add Car " + veh.Name + " to already completed articulated unit")
        End If

        ' If another cars are present already, set new car's destination to existing cars' destination
        If Vehicles.Count > 0 Then
            ' Every matching car overwrites the destination, so the last car with the same loaded
            ' and repair state wins; with no match the new car keeps its own.
            For Each v As Vehicle In Vehicles
                If v.IsLoaded = veh.IsLoaded AndAlso v.IsHomeForRepair = veh.IsHomeForRepair Then
                    veh.Destination = v.Destination
                End If
            Next
        End If
        Vehicles.Add(veh)
        veh.ArticCarset = Me
        If String.IsNullOrWhiteSpace(ReportingMark) And veh.IsArticEndUnit Then
            TrySetReportingMark(veh.Name)
        End If
    End Sub

    ' Where the name fits the pattern X XXX YYYY (X, ...) then "X XXX" is set as the ReportingMark, where X is any character and XXXX are the digits of the car's Reporting Number.
    Public Sub TrySetReportingMark(carName As String)
        ' Split() with no arguments splits on whitespace, so "AB 1234 5" gives "AB 1234"; fewer
        ' than three tokens leave the mark unchanged.
        Dim tokens() As String = carName.Split()
        If tokens.Length < 3 Then
            Return
        End If
        Me.ReportingMark = tokens(0) + " " + tokens(1)
    End Sub

    Public Sub MarkCarsetCompleted()
        _IsCompleted = True
    End Sub

    Public Sub SetDestination(sourceCar As Vehicle, dest As CarDestination)
        ' For a repair destination, cars home for repair take it, empty cars go unassigned and
        ' loaded cars keep theirs.
        If TypeOf dest Is HomeShopForRepairDestination Then
            For Each currCar As Vehicle In Vehicles
                If currCar.IsHomeForRepair Then
                    currCar.ArticUnitDestMap = dest
                ElseIf Not currCar.IsLoaded Then
                    currCar.ArticUnitDestMap = GameData.CarDestinations.UnassignedDestination
                End If
            Next

        Else
            If dest.IsAssigned Then
                For Each car As Vehicle In Vehicles
                    ' Any car home for repair blocks an assigned destination for the whole set.
                    If car.IsHomeForRepair Then Return
                Next
            End If

            For Each currCar As Vehicle In Vehicles
                If currCar.IsLoaded = sourceCar.IsLoaded AndAlso Not currCar.IsHomeForRepair Then currCar.ArticUnitDestMap = dest
            Next
        End If
    End Sub

    'Returns the end unit nearest to the specified unit, or the lead unit if none is specified
    Public Function GetEndUnit(Optional ByVal sourceUnit As Car = Nothing) As Car
        ''''''''''''''''''''''''
        'just return the lead unit if no detail is specified
        If IsNothing(sourceUnit) Then
            Return Vehicles(0)
        End If
        ''''''''''''''''''''''''''''''''''''''''''''''''''''
        If Not Vehicles.Contains(sourceUnit) Then
            Throw New Exception("Attempting to query articulated carset " + Me.ReportingMark + " which does not contain Car " + sourceUnit.Name)
        End If
        ''''''''''''''''''''''''
        'just return the same unit if it is the end unit
        If sourceUnit.IsArticEndUnit Then
            Return sourceUnit
        End If
        ''''''''''''''''''''''''
        Dim i As Integer = Vehicles.IndexOf(sourceUnit)
        ' Compares the distance to each end; with ArticLength 5, index 3 gives the last unit, and
        ' index 1 or 2 gives the lead unit.
        If i > (ArticLength - i - 1) Then
            Return Vehicles(Vehicles.Count - 1)
        Else
            Return Vehicles(0)
        End If
    End Function

    Public Function AreAnyLoaded() As Boolean
        For Each c As Vehicle In Vehicles
            If c.IsLoaded Then
                Return True
            End If
        Next
        Return False
    End Function

    Public Function GetLoadedDestination(Optional ByVal destToIgnore As CarDestination = Nothing) As CarDestination
        ''''''''''''''''''''''''
        For Each c As Vehicle In Vehicles
            If c.IsLoaded Then
                ' Returns the first loaded car's destination other than destToIgnore, or
                ' unassigned if there is none.
                If destToIgnore Is Nothing OrElse c.Destination <> destToIgnore Then
                    Return c.Destination
                End If
            End If
        Next
        ''''''''''''''''''''''''''''''''''''''''''''''''''''
        Return GameData.CarDestinations.UnassignedDestination
    End Function

    ''' <summary>
    ''' This is the default property, so carset(v) tests membership by reference.
    ''' </summary>
    Default Public ReadOnly Property IsCarInUnit(other As Vehicle) As Boolean
        Get
            For Each c As Vehicle In Vehicles
                If c Is other Then
                    Return True
                End If
            Next

            Return False
        End Get
    End Property
End Class
