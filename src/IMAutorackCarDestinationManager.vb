' Reads INI-style configuration files and collects the [Destinations] section of each into one map
' from yard ID to allowed destination IDs. Each file is passed through LoadFile, which reads it as
' plain text or decrypts it line by line, and then hands the lines to LoadDestinations. Entries
' for the same yard across files are appended to one list, so duplicates are kept. Callers should
' check DoesConfigExistForYard before GetAllowedDestinations, because the latter indexes the
' dictionary directly and fails for a yard with no entry.
Imports System.IO

Public Class IMAutorackCarDestinationManager

	Private Const DESTINATIONS_HEADER As String = "[Destinations]"
	''' <summary>
	''' Keyed by yard ID. GetAllowedDestinations returns the stored list itself, so a caller that
	''' changes it changes this map.
	''' </summary>
	Private allowedDestinations As New Dictionary(Of Integer, List(Of Integer))

	Public Sub New(ByVal inputFilePaths As IEnumerable(Of String), Optional ByVal encryptionKey As String = Nothing)
		For Each fp As String In inputFilePaths
			LoadFile(fp, encryptionKey)
		Next
	End Sub

	Public Sub LoadFile(ByVal inputFilePath As String, Optional ByVal encryptionKey As String = Nothing)

		Dim sLines As New List(Of String)

		' With a key, only the values inside [Destinations] are decrypted, each using the yard ID
		' followed by encryptionKey. Blank lines there are skipped, as LoadDestinations skips them. All
		' other lines, including headers, pass through unchanged.
		If Not IsNothing(encryptionKey) Then
			Dim origLines As New List(Of String)(File.ReadAllLines(inputFilePath))
			Dim inDestinations As Boolean = False
			For Each sLine As String In origLines
				If inDestinations Then
					' The closing header is kept so that LoadDestinations also sees the end of the
					' section.
					If sLine.StartsWith("[") Then
						inDestinations = False
						sLines.Add(sLine)
						Continue For
					ElseIf sLine = "" Then
						Continue For
					End If
					' The yard ID is the text before the first "=" and also takes part in that
					' line's decryption key, so it is left as plain text.
					Dim tempSplit() As String = SplitString.SplitEquals(sLine, 2)
					Dim yardID As String = tempSplit(0)
					Dim decryptedString As String = Encryption.DecryptString128Bit(tempSplit(1), yardID & encryptionKey)
					sLines.Add(yardID & "=" & decryptedString)
				Else
					If sLine = DESTINATIONS_HEADER Then
						inDestinations = True
						sLines.Add(sLine)
					Else
						sLines.Add(sLine)
					End If
				End If
			Next
		Else
			sLines.AddRange(File.ReadAllLines(inputFilePath))
		End If

		LoadDestinations(sLines)
	End Sub

	Private Sub LoadDestinations(ByVal fileLines As List(Of String))

		Dim inDestinationsSection As Boolean = False

		For Each iniLine As String In fileLines
			If inDestinationsSection Then
				If iniLine.StartsWith("[") Then
					' Parsing stops at the first header after [Destinations], so a later
					' [Destinations] section in the same file is ignored.
					Exit For
				ElseIf iniLine = "" Then
					Continue For
				End If
				Dim lineParams() As String = SplitString.SplitEquals(iniLine)
				' CInt throws on a yard ID or destination that is not numeric, which aborts
				' loading the rest of the file.
				Dim yardID As Integer = CInt(lineParams(0))
				Dim destList As New List(Of Integer)
				' An empty value still records the yard, with an empty list. For example "12=3,5"
				' maps 12 to [3, 5], while "12=" maps 12 to [], and DoesConfigExistForYard(12) is
				' then True.
				If lineParams(1) <> "" Then
					Dim delimDestinations() As String = SplitString.SplitComma(lineParams(1))
					For Each d As String In delimDestinations
						destList.Add(CInt(d))
					Next
				End If
				' A yard listed in several files or lines accumulates every destination. For
				' example "12=3" followed later by "12=3,7" gives [3, 3, 7].
				If allowedDestinations.ContainsKey(yardID) Then
					allowedDestinations(yardID).AddRange(destList)
				Else
					allowedDestinations(yardID) = destList
				End If
			Else
				If iniLine = DESTINATIONS_HEADER Then
					inDestinationsSection = True
				End If
			End If
		Next
	End Sub

	Public Function DoesConfigExistForYard(ByVal yardID As Integer) As Boolean
		Return allowedDestinations.ContainsKey(yardID)
	End Function

	Public Function GetAllowedDestinations(ByVal yardID As Integer) As List(Of Integer)
		Return allowedDestinations(yardID)
	End Function
End Class
