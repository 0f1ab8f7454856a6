Imports Newtonsoft.Json
Imports System.Text
Imports System.Security.Cryptography

''' <summary>
''' Encapsulates business logic around the Checksum used in Train Files
''' </summary>
Public Class TrainFileChecksum
    ''' <summary>
    ''' Some unguessable nonsense to muddle up any attempts to reverse-engineer the algorithm
    ''' </summary>
    Private Const SALT As String = "CHECKSUM_SALT_PLACEHOLDER"

    ''' <summary>
    ''' A HashAlgorithm instance is not thread-safe, so one TrainFileChecksum must not be shared
    ''' across concurrent calls.
    ''' </summary>
    Private hashAlgorithm As HashAlgorithm

    Public Sub New()
        ' The hash covers the lines joined by newlines, then the loco, car and caboose counts
        ' concatenated without separators, then SALT. Map, exit, day, UID and players are not
        ' included.
        hashAlgorithm = SHA256.Create()
    End Sub

    ''' <summary>
    ''' Calculates the correct checksum for the supplied lines (not including 'Checksum' line).
    ''' 
    ''' Things that are included in the checksum:
    ''' * All the data in the train file
    ''' * All the components of the train filename
    ''' </summary>
    Public Function ComputeChecksum(lines As List(Of String), filename As TrainFilename) As Long

        'Compute a string including all the train file lines, plus part of the train filename
        Dim preHashString As String = String.Join(Environment.NewLine, lines) & _
                                      filename.LocoCount & _
                                      filename.CarCount & _
                                      filename.CabooseCount & _
                                      SALT

        'Hash the string with SALT
        Dim hashBytes As Byte() = hashAlgorithm.ComputeHash(System.Text.Encoding.UTF8.GetBytes(preHashString))

        'Convert the hash to a int64
        Dim hashInt64String As String = Math.Abs(BitConverter.ToInt64(hashBytes, 0))

        ' Takes the first 8 hash bytes as an Int64 in machine byte order. Math.Abs keeps the
        ' result zero or positive, so "Mod 1000" in callers yields 0 to 999.
        Return hashInt64String

    End Function

End Class
