Option Compare Text
Imports System
Imports System.Text
Imports System.Security.Cryptography


#Region "Auth"
Public Class Auth
#Region "ComputeHash"


    Public Shared Function ComputeHash(ByVal plainText As String, ByVal hashAlgorithm As String, ByVal saltBytes As Byte()) As String


        ' If salt is not specified, generate it on the fly.

        If (saltBytes Is Nothing) Then

            ' Define min and max salt sizes.

            Dim minSaltSize As Integer = 4

            Dim maxSaltSize As Integer = 8

            ' Generate a random number for the size of the salt.

            Dim rand As Random = New Random()

            Dim saltSize As Integer = rand.Next(minSaltSize, maxSaltSize)

            ' Allocate a byte array, which will hold the salt.

            saltBytes = New Byte((saltSize) - 1) {}

            ' Initialize a random number generator.

            Dim rng As RNGCryptoServiceProvider = New RNGCryptoServiceProvider()

            ' Fill the salt with cryptographically strong byte values.

            rng.GetNonZeroBytes(saltBytes)

        End If

        ' Convert plain text into a byte array.

        Dim plainTextBytes As Byte() = Encoding.UTF8.GetBytes(plainText)

        ' Allocate array, which will hold plain text and salt.

        Dim plainTextWithSaltBytes() As Byte

        ReDim plainTextWithSaltBytes((plainTextBytes.Length + saltBytes.Length) - 1)

        ' Copy plain text bytes into resulting array.

        Dim i As Integer

        For i = 0 To ((plainTextBytes.Length) - 1)


            plainTextWithSaltBytes(i) = plainTextBytes(i)

        Next i


        ' Append salt bytes to the resulting array.

        Dim idx As Integer

        For idx = 0 To ((saltBytes.Length) - 1)

            plainTextWithSaltBytes((plainTextBytes.Length + idx)) = saltBytes(idx)

        Next idx

        ' Because we support multiple hashing algorithms, we must define

        ' hash object as a common (abstract) base class. We will specify the

        ' actual hashing algorithm class later during object creation.

        Dim hash As HashAlgorithm

        ' Make sure hashing algorithm name is specified.

        If (hashAlgorithm Is Nothing) Then

            hashAlgorithm = ""

        End If

        ' Initialize appropriate hashing algorithm class.

        Select Case (hashAlgorithm.ToUpper())

            Case "SHA1"

                hash = New SHA1Managed()

            Case "SHA256"

                hash = New SHA256Managed()


            Case "SHA384"

                hash = New SHA384Managed()


            Case "SHA512"

                hash = New SHA512Managed()

            Case Else

                Throw New ArgumentException("Unknown hash algorithm: " & hashAlgorithm, "hashAlgorithm")

        End Select

        ' Compute hash value of our plain text with appended salt.

        Dim hashBytes As Byte() = hash.ComputeHash(plainTextWithSaltBytes)

        ' Create array which will hold hash and original salt bytes.

        Dim hashWithSaltBytes() As Byte

        ReDim hashWithSaltBytes((hashBytes.Length + saltBytes.Length - 1))

        ' Copy hash bytes into resulting array.

        Dim X As Integer

        For X = 0 To ((hashBytes.Length) - 1)

            hashWithSaltBytes(X) = hashBytes(X)

        Next X


        ' Append salt bytes to the result.

        Dim saltIdx As Integer

        For saltIdx = 0 To ((saltBytes.Length) - 1)

            hashWithSaltBytes((hashBytes.Length + saltIdx)) = saltBytes(saltIdx)

        Next saltIdx

        ' Convert result into a base64-encoded string.

        Dim hashValue As String = Convert.ToBase64String(hashWithSaltBytes)

        ' Return the result.

        Return hashValue

    End Function
#End Region

#Region "VerifyHash"

    Public Shared Function VerifyHash(ByVal plainText As String, ByVal hashAlgorithm As String, ByVal hashValue As String) As Boolean

        ' Convert base64-encoded hash value into a byte array.

        Dim hashWithSaltBytes As Byte() = Convert.FromBase64String(hashValue)

        ' We must know size of hash (without salt).

        Dim hashSizeInBits As Integer

        Dim hashSizeInBytes As Integer

        ' Make sure that hashing algorithm name is specified.

        If (hashAlgorithm Is Nothing) Then

            hashAlgorithm = ""

        End If

        ' Size of hash is based on the specified algorithm.

        Select Case (hashAlgorithm.ToUpper())

            Case "SHA1"

                hashSizeInBits = 160

            Case "SHA256"

                hashSizeInBits = 256

            Case "SHA384"

                hashSizeInBits = 384


            Case "SHA512"

                hashSizeInBits = 512

            Case Else

                Throw New ArgumentException("Unknown hash algorithm: " & hashAlgorithm, "hashAlgorithm")

        End Select

        ' Convert size of hash from bits to bytes.

        hashSizeInBytes = (hashSizeInBits / 8)

        ' Make sure that the specified hash value is long enough.

        If (hashWithSaltBytes.Length < hashSizeInBytes) Then

            Return False

        End If

        ' Allocate array to hold original salt bytes retrieved from hash.

        Dim saltBytes() As Byte

        ReDim saltBytes((hashWithSaltBytes.Length - hashSizeInBytes - 1))


        ' Copy salt from the end of the hash to the new array.

        Dim i As Integer

        For i = 0 To ((saltBytes.Length) - 1)

            saltBytes(i) = hashWithSaltBytes((hashSizeInBytes + i))

        Next i


        ' Compute a new hash string.

        Dim expectedHashString As String = ComputeHash(plainText, hashAlgorithm, saltBytes)

        ' If the computed hash matches the specified hash,

        ' the plain text value must be correct.

        Return (hashValue = expectedHashString)


    End Function
#End Region

End Class
#End Region
