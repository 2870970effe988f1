Imports System.Text
Imports System.Security.Cryptography
Namespace Security
''' <summary>
''' Shared-only helper; the private constructor prevents instances.
''' </summary>
Public NotInheritable Class DpApi

#Region " Interface and properties "

    Private Const CLASS_NAME As String = "quarimex.Core.Security.DpApi"

    Public Enum Scope As Byte
        LocalMachine = 1
        CurrentUser = 2
    End Enum

    Private Sub New()
    End Sub

#End Region

#Region "Public methods(Encrypt, Decrypt, GenerateNewPassword ( int minimumLength, int maximumLength)"
#Region "Encrypt"
    ''' <summary>
    ''' Encrypts string value and returns Base64-string
    ''' </summary>
    ''' <param name="value">string value</param>
    ''' <returns>Encrypted Base64-string</returns>
    ''' <remarks>
    ''' This string is encrypted using Windows DPAPI
    ''' and returned as Base64-string.
    ''' </remarks>
    Public Shared Function Encrypt(ByVal value As String, _
                                    ByVal entropy As String, _
                                    ByVal scope As Scope) As String
        Dim value_data As Byte()
        Dim value_enc_data As Byte()
        Dim entropy_data As Byte()

        Dim dp_scope As DataProtectionScope

        Try

            ' Initialize with empty string

            Dim encryptedValue As String = String.Empty

            value = Trim(value)
            ' Leading and trailing spaces are removed before encryption, so Decrypt returns the
            ' trimmed text. Blank or Nothing input gives "".
            If Len(value) > 0 Then
                ' A scope value outside the enum leaves dp_scope at its default,
                ' DataProtectionScope.CurrentUser.
                Select Case scope
                    Case DpApi.Scope.LocalMachine
                        dp_scope = DataProtectionScope.LocalMachine

                    Case DpApi.Scope.CurrentUser
                        dp_scope = DataProtectionScope.CurrentUser
                End Select

                ' Encode value using UTF8 encoding

                value_data = Encoding.UTF8.GetBytes(value)
                ' Decrypt must be given the same entropy text and scope. CurrentUser data can only
                ' be read by the same Windows user, and LocalMachine data by any account on the
                ' same machine.
                entropy_data = Encoding.UTF8.GetBytes(entropy)

                ' Encrypt value using ProtectedData class provided by DPAPI

                value_enc_data = ProtectedData.Protect(value_data, entropy_data, dp_scope)

                ' Encode encrypted value as Base64 string

                encryptedValue = System.Convert.ToBase64String(value_enc_data)

            End If

            Return encryptedValue

        Catch

            ' Every failure, including a Nothing entropy, ends here and returns "", the same
            ' result as blank input.
            Err.Clear()
            Return ""

        End Try
    End Function
#End Region

#Region "Decrypt"
    ''' <summary>
    ''' Decrypts Base64-string and returns original string value.
    ''' </summary>
    ''' <param name="value">Base64-string that represents encrypted value</param>
    ''' <param name="scope">Scope of protection</param>
    ''' <returns>Decrypted string value</returns>
    ''' <remarks>
    ''' This string is decrypted using Windows DPAPI
    ''' </remarks>
    Public Shared Function Decrypt(ByVal value As String, _
                                    ByVal entropy As String, _
                                    ByVal scope As Scope) As String

        Dim value_enc_data As Byte()
        Dim value_data As Byte()
        Dim entropy_data As Byte()

        Dim dp_scope As DataProtectionScope

        Try

            ' Initialize with empty string

            Dim decryptedValue As String = String.Empty

            value = Trim(value)
            If Len(value) > 0 Then
                Select Case scope
                    Case DpApi.Scope.LocalMachine
                        dp_scope = DataProtectionScope.LocalMachine

                    Case DpApi.Scope.CurrentUser
                        dp_scope = DataProtectionScope.CurrentUser
                End Select

                ' Decode Base64-string value

                value_enc_data = System.Convert.FromBase64String(value)
                entropy_data = Encoding.UTF8.GetBytes(entropy)
                ' Decrypt value using ProtectedData class provided by DPAPI

                value_data = ProtectedData.Unprotect(value_enc_data, entropy_data, dp_scope)

                ' Decode value using UTF8 encoding

                decryptedValue = Encoding.UTF8.GetString(value_data)

            End If

            Return decryptedValue

        Catch

            ' Bad Base64, a different entropy or scope, or another user's data all end here and
            ' yield an empty string.
            Err.Clear()

            ' Failed to decrypt data

            Return String.Empty

        End Try
    End Function
#End Region

#Region "GenerateNewPassword(Integer minimumLength, Integer maximumLength)"
    ''' <summary>
    ''' Returns a password whose random length lies between minimumLength and maximumLength
    ''' inclusive. Non-positive or reversed bounds, or any failure, give "".
    ''' </summary>
    Public Shared Function GenerateNewPassword(ByVal minimumLength As Integer, ByVal maximumLength As Integer) As String

        Try

            If minimumLength <= 0 OrElse maximumLength <= 0 OrElse minimumLength > maximumLength _
            Then

                Return ""

            End If

            Dim chars(1)() As Char

            ' The letter set omits I, i, l, O and o, and the digit set omits 0 and 1.
            chars(0) = "AaBbCcDdEeFfGgHhJjKkLMmNnPpQqRrSsTtUuVvWwXxYyZz".ToCharArray
            chars(1) = "23456789".ToCharArray

            Dim charsLen(chars.Length - 1) As Integer

            Dim i As Integer

            For i = 0 To charsLen.Length - 1

                ' Store the number of characters of each group in an array

                charsLen(i) = chars(i).Length

            Next

            ' Initialize an array that will store indexes to the chars array that points to 
            ' the randomly generated character group

            Dim charsIndexes(chars.Length - 1) As Integer

            ' Assign an integer in 0..Len(chars) range to the elements of charsIndexes

            For i = 0 To charsIndexes.Length - 1


                charsIndexes(i) = i

            Next

            Dim rndGenerator As New System.Security.Cryptography.RNGCryptoServiceProvider

            ' Generate a buffer to store the random result

            Dim resultBuffer As Char() = Nothing

            If minimumLength < maximumLength Then

                ' VB array bounds are upper indexes, so the length is NextInt + 1. For 8 and 12,
                ' NextInt yields 7 to 11, giving 8 to 12 characters.
                resultBuffer = New Char(NextInt(rndGenerator, minimumLength - 1, maximumLength)) {}

            Else

                resultBuffer = New Char(minimumLength - 1) {}

            End If

            Dim indexLimit, position, randomIndex As Integer

            indexLimit = charsIndexes.Length - 1

            For position = 0 To resultBuffer.Length - 1

                If indexLimit = 0 Then


                    randomIndex = 0

                Else

                    randomIndex = NextInt(rndGenerator, 0, indexLimit + 1)

                End If

                ' Use randomIndex to get the index of a character group in charsIndexes, then store this index to groupIndex

                Dim groupIndex As Integer = charsIndexes(randomIndex)

                ' Initialize charsPositionLimit with the number of characters in the selected group minus 1

                Dim charsPositionLimit As Integer = charsLen(groupIndex) - 1

                ' Use charsPositionLimit to randomly choose a position in the chars group,
                ' then store it to charsRndPosition

                Dim charsRndPosition As Integer

                If charsPositionLimit = 0 Then

                    charsRndPosition = 0

                Else

                    ' Picks among the group's characters not yet used. The chosen one is swapped
                    ' to the end and the count shrinks, so no character repeats within a group
                    ' until the group is used up.
                    charsRndPosition = NextInt(rndGenerator, 0, charsPositionLimit + 1)
                End If

                ' Use charsRndPosition and groupIndex as indexers in chars to get a character
                ' that's randomly chosen, then store this character in resultBuffer.

                resultBuffer(position) = chars(groupIndex)(charsRndPosition)

                ' With one character left it was just taken, so the group is refilled to its full
                ' length.
                If charsPositionLimit = 0 Then

                    ' If a group has only one character in it,
                    ' then re-initialize this entry to its maximum available number in charsLen array

                    charsLen(groupIndex) = chars(groupIndex).Length

                Else

                    ' If it has more than one character, then swap the last item in that subgroup
                    ' with the item pointed to by charsRndPosition, to prevent further duplicate selection

                    If charsPositionLimit <> charsRndPosition Then
                        Dim tmpChar As Char = chars(groupIndex)(charsPositionLimit)
                        chars(groupIndex)(charsPositionLimit) = chars(groupIndex)(charsRndPosition)
                        chars(groupIndex)(charsRndPosition) = tmpChar

                    End If

                    ' Decrease the number of available characters in the group by one

                    charsLen(groupIndex) -= 1
                End If

                If indexLimit = 0 Then

                    ' Re-initialize this entry to its old value in charsIndexes array

                    indexLimit = charsIndexes.Length - 1

                Else

                    If indexLimit <> randomIndex Then
                        Dim tmp As Integer = charsIndexes(indexLimit)
                        charsIndexes(indexLimit) = charsIndexes(randomIndex)
                        charsIndexes(randomIndex) = tmp
                    End If

                    indexLimit -= 1

                End If

            Next

            rndGenerator.Dispose()

            ' Return the new random password
            Return New String(resultBuffer)

        Catch

            ' In case of errors, just return an empty string

            Err.Clear()

            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns a value in [minValue, maxValue), or minValue when the range is empty.
    ''' </summary>
    Private Shared Function NextInt(ByVal rng As RandomNumberGenerator, ByVal minValue As Integer, ByVal maxValue As Integer) As Integer
        If minValue >= maxValue Then Return minValue
        Dim range As Long = CLng(maxValue) - CLng(minValue)
        ' Rejection sampling avoids modulo bias. For a range of 10 the limit is 4294967290, so
        ' draws from 4294967290 to 4294967295 are retried.
        Dim limit As Long = (4294967296L \ range) * range
        Dim buffer(3) As Byte
        Dim value As Long
        Do
            rng.GetBytes(buffer)
            value = BitConverter.ToUInt32(buffer, 0)
        Loop While value >= limit
        Return CInt(minValue + (value Mod range))
    End Function
#End Region
#End Region
End Class
End Namespace
