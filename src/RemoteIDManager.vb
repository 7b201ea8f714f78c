' Supplies a nine-digit identifier for this machine. A non-blank ELLEFEN_TEST_ID environment
' variable overrides everything. Otherwise the value stored in a per-user local application data
' file is reused, and a new random ID is generated and saved when that file is missing or
' malformed. GetRemoteID is the entry point, and the other two methods serve it.
Imports System.IO
Imports System.Security.Cryptography

Public Class RemoteIDManager
    Private Shared Function GetIDFilePath() As String
        Dim directoryPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "ElleFen")

        If Not Directory.Exists(directoryPath) Then
            Directory.CreateDirectory(directoryPath)
        End If

        Return Path.Combine(directoryPath, "RemoteID.txt")
    End Function

    Public Shared Function GetRemoteID() As String
        Dim testRemoteId As String = Environment.GetEnvironmentVariable("ELLEFEN_TEST_ID")
        If Not String.IsNullOrWhiteSpace(testRemoteId) Then
            testRemoteId = testRemoteId.Trim()
            If testRemoteId.Length = 9 AndAlso testRemoteId.All(Function(c As Char) Char.IsDigit(c)) Then
                Return testRemoteId
            End If

            ' A set but malformed override raises an error rather than falling back to the stored
            ' ID.
            Throw New InvalidOperationException("ELLEFEN_TEST_ID must contain exactly nine digits.")
        End If

        Dim filePath As String = GetIDFilePath()

        If File.Exists(filePath) Then
            Dim existingID As String = File.ReadAllText(filePath).Trim()
            ' A file holding anything other than exactly nine digits is treated as absent and is
            ' overwritten below.
            If existingID.Length = 9 AndAlso existingID.All(Function(c As Char) Char.IsDigit(c)) Then
                Return existingID
            End If
        End If

        Dim newId As String = GenerateNewID()
        File.WriteAllText(filePath, newId)
        Return newId
    End Function

    Private Shared Function GenerateNewID() As String
        Dim randomBytes As Byte() = New Byte(3) {}

        Using rng = RandomNumberGenerator.Create()
            rng.GetBytes(randomBytes)
        End Using

        Dim randomNumber As UInt64 = BitConverter.ToUInt32(randomBytes, 0)
        ' Maps the 32-bit random value into 100000000–999999999, so the string is always nine
        ' digits with no leading zero; e.g. 4294967295 mod 900000000 = 694967295, which gives
        ' 794967295.
        Dim idNumber As UInt64 = 100000000UL + (randomNumber Mod 900000000UL)
        Return idNumber.ToString()
    End Function


End Class
