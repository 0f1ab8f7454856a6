' Shows counts of sections per car type that load, per car type that unload, and per siding
' number, all supplied by the caller, and flags sidings with mixed car types. Picking a list entry
' while a highlight box is checked writes the shared MapMake fields highlightCarType,
' carTypeToHighlight, ivaload and sidingToHighlight, which drive map highlighting elsewhere.
' Car-type selections are mapped back by re-walking ParentCarTypes with the same count-above-zero
' filter used to fill the lists. Form1.CarTypesButton is disabled while the form is open, and
' closing by any route clears both highlights and re-enables it.
Imports ElroBex
Namespace Global.SelsaNix
Public Class carcheckform

    ''' <summary>
    ''' Both car-type dictionaries are indexed for every parent car type, so each needs a key for
    ''' all of them or Load throws KeyNotFoundException.
    ''' </summary>
    Private numSectionsLoadCarType As Dictionary(Of ElroBex.CarType, Integer)
    Private numSectionsUnloadCarType As Dictionary(Of ElroBex.CarType, Integer)
    ''' <summary>
    ''' Keys are siding numbers, with -1 for the entry shown as NDS; values are section counts.
    ''' </summary>
    Private numSidingNumberedSections As Dictionary(Of Integer, Integer)
    Private conflictingSidings As List(Of Integer)
    ''' <summary>
    ''' Parallel to SidingNumListBox items so a selected index yields its siding number.
    ''' </summary>
    Private sidingNumbersListed As List(Of Integer)

    Public Sub New(numSectionsLoadCarType As Dictionary(Of ElroBex.CarType, Integer),
                   numSectionsUnloadCarType As Dictionary(Of ElroBex.CarType, Integer),
                   numSidingNumberedSections As Dictionary(Of Integer, Integer),
                   conflictingSidings As List(Of Integer))
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.numSectionsLoadCarType = numSectionsLoadCarType
        Me.numSectionsUnloadCarType = numSectionsUnloadCarType
        Me.numSidingNumberedSections = numSidingNumberedSections
        Me.conflictingSidings = conflictingSidings
    End Sub
    Private Sub ExitButton_Click(sender As System.Object, _
         e As System.EventArgs) Handles ExitButton.Click

        ' A sidingToHighlight of 0 means no siding is highlighted.
        MapMake.highlightCarType = False
        MapMake.sidingToHighlight = 0
        Form1.CarTypesButton.Enabled = True
        Me.Close()
    End Sub

    ' The window's close box closes the form without Exit, so the same cleanup runs here.
    Private Sub carcheckform_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        MapMake.highlightCarType = False
        MapMake.sidingToHighlight = 0
        Form1.CarTypesButton.Enabled = True
    End Sub

    Private Sub carcheckform_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        MapMake.highlightCarType = False
        Form1.CarTypesButton.Enabled = False
        Dim carType As ElroBex.CarType
        For Each carType In ElroBex.GameData.ParentCarTypes
            If numSectionsLoadCarType(carType) > 0 Then
                LoadListBox.Items.Add(carType.Name & ": " & numSectionsLoadCarType(carType))
            End If
            If numSectionsUnloadCarType(carType) > 0 Then
                UnloadListBox.Items.Add(carType.Name & ": " & numSectionsUnloadCarType(carType))
            End If
        Next
        sidingNumbersListed = New List(Of Integer)
        ' Only keys 1 to 99 are shown, in ascending order, followed by -1. For keys {7, 3, -1} the
        ' list reads "3", "7", "NDS" and sidingNumbersListed is [3, 7, -1].
        For sidingNum As Integer = 1 To 99
            If Me.numSidingNumberedSections.ContainsKey(sidingNum) Then
                sidingNumbersListed.Add(sidingNum)
                Dim sidingText As String = sidingNum & ": " & numSidingNumberedSections(sidingNum)
                If (conflictingSidings.Contains(sidingNum)) Then
                    sidingText &= " - Error: mixed car types"
                End If
                SidingNumListBox.Items.Add(sidingText)
            End If
        Next
        If Me.numSidingNumberedSections.ContainsKey(-1) Then
            sidingNumbersListed.Add(-1)
            Dim sidingText As String = "NDS: " & numSidingNumberedSections(-1)
            SidingNumListBox.Items.Add(sidingText)
        End If
    End Sub

    ' Handle the load selection list
    Private Sub LoadListBox_SelectedIndexChanged(sender As Object, e As EventArgs) Handles LoadListBox.SelectedIndexChanged
        ' Clearing the other list below fires its SelectedIndexChanged with no selection, and this
        ' early exit keeps that nested call from changing ivaload or the highlight.
        If LoadListBox.SelectedIndices.Count = 0 Then
            Exit Sub
        End If
        UnloadListBox.SelectedIndex = -1
        ' 0 selects the load dictionary and list in ApplyHighlightCarType; 1 selects the unload
        ' ones.
        MapMake.ivaload = 0
        ApplyHighlightCarType()
    End Sub

    ' Handle the unload selection list
    Private Sub UnloadListBox_SelectedIndexChanged(sender As Object, e As EventArgs) Handles UnloadListBox.SelectedIndexChanged
        If UnloadListBox.SelectedIndices.Count = 0 Then
            Exit Sub
        End If
        LoadListBox.SelectedIndex = -1
        MapMake.ivaload = 1
        ApplyHighlightCarType()
    End Sub

    ' Handle the siding selection list
    Private Sub SidingNumListBox_SelectedIndexChanged(sender As Object, e As EventArgs) Handles SidingNumListBox.SelectedIndexChanged
        ' Get the currently selected siding number
        If HighlightSidingCheckBox.Checked Then
            SetSidingToHighlight()
        End If
    End Sub

    ' Actually do the car type highlight
    Private Sub ApplyHighlightCarType()
        If Not HighlightCarTypeCheckBox.Checked Then
            Exit Sub
        End If
        ' Figure out the car type to highlight
        Dim n As Integer = -1
        If MapMake.ivaload = 0 Then
            For Each carType As ElroBex.CarType In ElroBex.GameData.ParentCarTypes
                If numSectionsLoadCarType(carType) > 0 Then
                    n += 1
                    If n = LoadListBox.SelectedIndex Then
                        MapMake.carTypeToHighlight = carType
                        MapMake.highlightCarType = True
                        Exit Sub
                    End If
                End If
            Next
        Else
            For Each carType As ElroBex.CarType In ElroBex.GameData.ParentCarTypes
                If numSectionsUnloadCarType(carType) > 0 Then
                    n += 1
                    If n = UnloadListBox.SelectedIndex Then
                        MapMake.carTypeToHighlight = carType
                        MapMake.highlightCarType = True
                        Exit Sub
                    End If
                End If
            Next
        End If
        ' Reached when no listed type matches, such as a selected index of -1, so any stale
        ' highlight is dropped.
        MapMake.highlightCarType = False
    End Sub

    Private Sub HighlightCarTypeCheckBox_CheckedChanged(sender As Object, e As EventArgs) Handles HighlightCarTypeCheckBox.CheckedChanged
        If HighlightCarTypeCheckBox.Checked Then
            ApplyHighlightCarType()
        Else
            MapMake.highlightCarType = False
        End If
    End Sub

    Private Sub HighlightSidingCheckBox_CheckedChanged(sender As Object, e As EventArgs) Handles HighlightSidingCheckBox.CheckedChanged
        If HighlightSidingCheckBox.Checked Then
            SetSidingToHighlight()
        Else
            MapMake.sidingToHighlight = 0
        End If
    End Sub

    Private Sub SetSidingToHighlight()
        Dim selectedIndex As Integer = SidingNumListBox.SelectedIndex
        If selectedIndex >= 0 Then
            ' May be -1 when the NDS entry is selected.
            MapMake.sidingToHighlight = sidingNumbersListed(selectedIndex)
        Else
            MapMake.sidingToHighlight = 0
        End If
    End Sub

End Class
End Namespace
