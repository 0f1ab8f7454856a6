' Functions used to allocate sections to sidings
Public Class SidingNumberAssignments

    ' Intended to be called by the FYM Map editor and returns the invalid siding numbers and sections by siding
    Public Shared Function AssignSectionsToSidings(ByVal trackSections As Dictionary(Of Integer, TrackSection)) As Tuple(Of List(Of Integer), Dictionary(Of Integer, List(Of TrackSection)))
        ' Only load or unload sections with a siding number above zero are taken as seeds
        ' here.
        Dim sectionsBySiding As Dictionary(Of Integer, List(Of TrackSection)) = GetNumberedSidings(trackSections)
        ' Checked before the sidings grow, so only conflicts among hand-numbered sections are
        ' reported.
        Dim invalidSidingNumbers As List(Of Integer) = CheckSidingNumbersUnique(sectionsBySiding)
        ' Contiguous growth must run first: the nearest-siding pass measures distances against
        ' the grown sidings.
        AssignContiguousSectionsToSidings(trackSections, sectionsBySiding)
        AssignNearestSectionsToSidings(trackSections, sectionsBySiding)
        Return New Tuple(Of List(Of Integer), Dictionary(Of Integer, List(Of TrackSection)))(invalidSidingNumbers, sectionsBySiding)
    End Function

    ' Get a list of sections that have siding numbers
    Private Shared Function GetNumberedSidings(ByVal trackSections As Dictionary(Of Integer, TrackSection)) As Dictionary(Of Integer, List(Of TrackSection))
        Dim sectionsBySiding As New Dictionary(Of Integer, List(Of TrackSection))
        ' Keys are created only when a section is added, so every siding list found here holds
        ' at least one section.
        For Each ts As TrackSection In trackSections.Values.Where(Function(temp) temp.sidingNumber > 0 AndAlso (temp.IsLoad OrElse temp.IsUnload))
            If Not sectionsBySiding.ContainsKey(ts.sidingNumber) Then
                sectionsBySiding(ts.sidingNumber) = New List(Of TrackSection)
            End If
            sectionsBySiding(ts.sidingNumber).Add(ts)
        Next
        Return sectionsBySiding
    End Function

    ' Determines whether two sections can be on the same siding or not
    Private Shared Function IsCompatibleSiding(ByVal ts1 As TrackSection, ByVal ts2 As TrackSection) As Boolean
        ' Sections match only if their ulMask and both load and unload flags are equal.
        Return ts1.ulMask = ts2.ulMask AndAlso ts1.IsLoad = ts2.IsLoad AndAlso ts1.IsUnload = ts2.IsUnload
    End Function

    ' Checks that all sections of a siding are compatible with its first section. Returns a list of sidings that are not.
    Private Shared Function CheckSidingNumbersUnique(ByVal sectionsBySiding As Dictionary(Of Integer, List(Of TrackSection))) As List(Of Integer)
        Dim invalidSidingNumbers As New List(Of Integer)
        For Each sidingNum As Integer In sectionsBySiding.Keys
            Dim firstOfSiding As TrackSection = Nothing
            For Each ts As TrackSection In sectionsBySiding(sidingNum)
                If firstOfSiding Is Nothing Then
                    firstOfSiding = ts
                Else
                    ' A siding is added once for each mismatching section, so the returned
                    ' list can repeat a number.
                    If Not IsCompatibleSiding(firstOfSiding, ts) Then
                        invalidSidingNumbers.Add(sidingNum)
                    End If
                End If
            Next
        Next
        Return invalidSidingNumbers
    End Function

    ' Builds a list of sections next to sections that already have siding numbers into the same siding
    ' Doesn't modify existing siding numbers
    Private Shared Sub AssignContiguousSectionsToSidings(ByVal trackSections As Dictionary(Of Integer, TrackSection), ByVal sectionsBySiding As Dictionary(Of Integer, List(Of TrackSection)))

        ' Get the set of all sections already allocated to a siding
        Dim sectionsInSidings As New HashSet(Of TrackSection)
        ' Sections numbered by hand in any siding are excluded up front, so no siding absorbs
        ' another siding's numbered section.
        For Each sidingNum As Integer In sectionsBySiding.Keys
            For Each ts As TrackSection In sectionsBySiding(sidingNum)
                sectionsInSidings.Add(ts)
            Next
        Next

        ' Loop over all sidings
        For Each sidingNum As Integer In sectionsBySiding.Keys

            ' Loop over all sections in the siding
            Dim sectionsToConsider As New Queue(Of TrackSection)(sectionsBySiding(sidingNum))
            ' Growth is breadth-first through compatible neighbours. The set is shared, so a
            ' siding enumerated earlier claims a disputed neighbour first.
            Do While sectionsToConsider.Count > 0
                Dim ts As TrackSection = sectionsToConsider.Dequeue
                sectionsInSidings.Add(ts)

                ' Loop over all attached sections
                For Each otherID As Integer In {ts.ConnA, ts.ConnB, ts.ConnC, ts.ConnD}
                    ' A connection back to the section itself is skipped.
                    If otherID = ts.id Then
                        Continue For
                    End If
                    ' Every connection ID must be a key of trackSections, or this lookup
                    ' throws KeyNotFoundException.
                    Dim otherTS As TrackSection = trackSections(otherID)
                    If sectionsInSidings.Contains(otherTS) Then
                        Continue For
                    End If

                    If IsCompatibleSiding(ts, otherTS) Then
                        sectionsBySiding(sidingNum).Add(otherTS)
                        sectionsInSidings.Add(otherTS)
                        sectionsToConsider.Enqueue(otherTS)
                    End If

                Next
            Loop
        Next

    End Sub

    ' Assign sections to nearby sidings that are not already numbered
    Private Shared Sub AssignNearestSectionsToSidings(ByVal trackSections As Dictionary(Of Integer, TrackSection), ByVal sectionsBySiding As Dictionary(Of Integer, List(Of TrackSection)))

        ' Get the set of all sections already allocated to a siding
        Dim sectionsInSidings As New HashSet(Of TrackSection)
        ' Rebuilt here so it includes the sections added by contiguous growth.
        For Each sidingNum As Integer In sectionsBySiding.Keys
            For Each ts As TrackSection In sectionsBySiding(sidingNum)
                sectionsInSidings.Add(ts)
            Next
        Next

        ' Sidings with number zero
        If Not sectionsBySiding.ContainsKey(0) Then
            ' Siding 0 receives sections with no compatible siding within range.
            sectionsBySiding(0) = New List(Of TrackSection)
        End If

        ' Loop over all unallocated loads/unloads
        For Each ts As TrackSection In trackSections.Values.Where(Function(temp) (temp.IsLoad OrElse temp.IsUnload))

            ' Find the nearest siding
            Dim closestDist As Double = 100
            ' A siding must come closer than 100 units, or the section falls back to siding 0.
            Dim closestSidingNum As Integer = 0
            If sectionsInSidings.Contains(ts) Then
                Continue For
            End If

            ' Siding 0 is skipped: it is the fallback and may be empty, and reading its first
            ' section would throw.
            For Each sidingNum As Integer In sectionsBySiding.Keys
                If sidingNum = 0 Then
                    Continue For
                End If

                ' Check whether the section is compatible for this siding
                Dim sectionArray As List(Of TrackSection) = sectionsBySiding(sidingNum)
                ' Compatibility is judged against the first section only.
                Dim firstTS As TrackSection = sectionArray(0)
                If Not IsCompatibleSiding(firstTS, ts) Then
                    Continue For
                End If

                For Each sidingTS In sectionsBySiding(sidingNum)
                    ' Distance runs from the section's mean point to each member's segment.
                    ' Strict less-than keeps the earlier siding on a tie.
                    Dim d As Double = GeometricOperations.GetDistanceToSegment(sidingTS.X1, sidingTS.Y1, sidingTS.X2, sidingTS.Y2, ts.MeanX, ts.MeanY)
                    If d < closestDist Then
                        closestSidingNum = sidingNum
                        closestDist = d
                    End If
                Next
            Next
            ' Sections added here lengthen the siding's list, so they count in distances for
            ' sections processed later.
            sectionsBySiding(closestSidingNum).Add(ts)
        Next

    End Sub

    ' Intended for use in simulations. Returns a dict of SectionID->SidingNumber
    Public Shared Function FromTrackSections(ByVal trackSections As Dictionary(Of Integer, TrackSection)) As Dictionary(Of Integer, Integer)
        ' The list of invalid siding numbers is not used here.
        Dim assignments As Tuple(Of List(Of Integer), Dictionary(Of Integer, List(Of TrackSection))) = AssignSectionsToSidings(trackSections)
        Dim sectionsBySiding As Dictionary(Of Integer, List(Of TrackSection)) = assignments.Item2
        Dim ret As New Dictionary(Of Integer, Integer)
        For Each siding As Integer In sectionsBySiding.Keys
            For Each ts As TrackSection In sectionsBySiding(siding)
                ' Only load and unload sections appear. A section listed under several sidings
                ' keeps the last one written.
                ret(ts.id) = siding
            Next
        Next
        Return ret
    End Function

    ' Intended for use in simulations. Returns a dict of SectionID->SidingNumber
    Public Shared Function FromTrackArrays(ByVal maxTrackID As Integer, ByVal trackTypeArr As Integer(), ByVal ulMaskArr As Long(), ByVal exitSidingNumberArr As Integer(), ByVal connAArr As Integer(), ByVal connBArr As Integer(), ByVal connCArr As Integer(), ByVal connDArr As Integer(), ByVal x1Arr As Integer(), ByVal y1Arr As Integer(), ByVal x2Arr As Integer(), ByVal y2Arr As Integer()) As Dictionary(Of Integer, Integer)
        Dim trackSections As New Dictionary(Of Integer, TrackSection)
        ' Arrays are read at indices 1 to maxTrackID, so each needs a length of at least
        ' maxTrackID + 1.
        For i = 1 To maxTrackID
            Dim ts As New TrackSection(i)
            ts.SectionTypeMask = trackTypeArr(i)
            ts.ulMask = ulMaskArr(i)
            Dim exitSidingNumber As Integer = exitSidingNumberArr(i)
            ' Only negative values set a siding number: -3 gives siding 3. Zero or positive
            ' values leave it unset.
            If exitSidingNumber < 0 Then
                ts.sidingNumber = -exitSidingNumber
            End If
            ' Connection IDs must lie in 1 to maxTrackID, because later lookups only find IDs
            ' that were added here.
            ts.SetCoordAndConns(x1Arr(i), y1Arr(i), x2Arr(i), y2Arr(i), connAArr(i), connBArr(i), connCArr(i), connDArr(i))
            trackSections(i) = ts
        Next
        Return FromTrackSections(trackSections)
    End Function

End Class
