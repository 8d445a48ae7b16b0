Imports System.IO
Imports System.Security.Cryptography
Imports System.Reflection

Namespace RenleTro.GalaxyTrack.IxreLia.Core
    ''' <summary>
    ''' Returns a resource stream's payload as bytes. The stream holds a four-byte header, then
    ''' either plain bytes or DES ciphertext preceded by an eight-byte IV and an eight-byte key.
    ''' </summary>
    Friend NotInheritable Class ResourceDecryptor

        Private Shared ReadOnly lockObject As Object

        Private Shared ReadOnly memoryStream1 As MemoryStream = Nothing
        Private Shared ReadOnly memoryStream2 As MemoryStream = Nothing

        Private Shared ReadOnly minBufferSize As Integer = Integer.MaxValue
        Private Shared ReadOnly maxBufferSize As Integer = Integer.MinValue

        Private Shared ReadOnly keyByte As Byte

        Shared Sub New()
            memoryStream1 = New MemoryStream(0)
            memoryStream2 = New MemoryStream(0)
            lockObject = New Object()
        End Sub

        ''' <summary>
        ''' The simple name is everything before the first comma of the full name, and a name with
        ''' no comma is returned whole.
        ''' </summary>
        Private Shared Function GetSimpleName(ByVal asm As System.Reflection.Assembly) As String
            Dim result As String = asm.FullName
            Dim pos As Integer = result.IndexOf(","c)
            If pos >= 0 Then result = result.Substring(0, pos)
            Return result
        End Function
        ''' <summary>
        ''' Reads the 16 hex digits after the token tag in the full name. A token of
        ''' 0123456789abcdef gives the bytes 01 23 45 67 89 AB CD EF in written order, and a null
        ''' token, a missing tag or any parse failure gives Nothing.
        ''' </summary>
        Private Shared Function GetPublicKeyToken(ByVal asm As System.Reflection.Assembly) As Byte()
            Try
                Dim name As String = asm.FullName
                Dim pos As Integer = name.IndexOf("PublicKeyToken=")
                If pos < 0 Then
                    pos = name.IndexOf("publickeytoken=")
                End If
                If pos < 0 Then Return Nothing
                ' 15 is the length of the tag text, so pos now points at the first token
                ' character.
                pos += 15
                If name(pos) = "n"c OrElse name(pos) = "N"c Then Return Nothing
                Dim keyToken As String = name.Substring(pos, 16)
                Dim pk As Int64 = Int64.Parse(keyToken, System.Globalization.NumberStyles.HexNumber)
                Dim res As Byte() = BitConverter.GetBytes(pk)
                ' GetBytes follows the platform byte order, least significant first on
                ' little-endian devices, and reversing restores the order of the hex digits.
                Array.Reverse(res)
                Return res
            Catch
            End Try
            Return Nothing
        End Function

        Friend Shared Function Decrypt(ByVal inputStream As System.IO.Stream) As Byte()

            ' The lock serializes use of the shared decrypt buffer across threads.
            SyncLock lockObject
                Return InternalDecrypt(97, inputStream)
            End SyncLock

        End Function

        Friend Shared Function Decrypt(ByVal key As Long, ByVal inputStream As System.IO.Stream) As Byte()

            Return Decrypt(inputStream)

        End Function

        Friend Shared Function InternalDecrypt(ByVal key As Long, ByVal inputStream As System.IO.Stream) As Byte()

            Dim returnedStream As Stream = inputStream
            Dim rawStream As MemoryStream = Nothing

            'first must read flags
            Dim flagword As UInt16 = CUShort(inputStream.ReadByte() And &HFFFF)
            flagword = CType(Not flagword, UInt16)
            flagword = CType(Not flagword, UInt16)
            'just read the rest of the flags (not currenly assigned)
            For i As Integer = 1 To 3
                ' Header bytes two to four are read and discarded, so the payload starts at offset
                ' 4.
                inputStream.ReadByte()
            Next

            'if the stream is encrypted then use the DESCryptoServiceProvider to decode
            If (flagword And 2) <> 0 Then
                ' Bit value 2 of the first header byte selects the encrypted layout.
                Dim des As New DESCryptoServiceProvider()

                Dim iv As Byte() = New [Byte](7) {}
                inputStream.Read(iv, 0, 8)
                des.IV = iv

                Dim keyiv As Byte() = New Byte(7) {}
                Dim len As Integer = inputStream.Read(keyiv, 0, 8)
                Dim keyIsNull As Boolean = True
                For Each ch As Byte In keyiv
                    If ch <> 0 Then
                        keyIsNull = False
                        Exit For
                    End If
                Next

                ' When the eight key bytes read from the stream are all zero, the key comes from
                ' the executing assembly's public key token.
                If keyIsNull Then keyiv = GetPublicKeyToken(System.Reflection.Assembly.GetExecutingAssembly())
                des.Key = keyiv

                If memoryStream1 Is Nothing Then
                    If minBufferSize = Integer.MaxValue Then
                        memoryStream1.Capacity = CInt(inputStream.Length)
                    Else
                        memoryStream1.Capacity = minBufferSize
                    End If
                End If

                memoryStream1.Position = 0

                Dim descsp As ICryptoTransform = des.CreateDecryptor()
                Dim bin As Integer = descsp.InputBlockSize
                Dim bout As Integer = descsp.OutputBlockSize
                Dim intodes As Byte() = New [Byte](descsp.OutputBlockSize - 1) {}
                Dim buffer As Byte() = New [Byte](descsp.InputBlockSize - 1) {}

                Dim startPos As Integer = CInt(inputStream.Position)
                ' Whole 8-byte blocks go through TransformBlock while more than one block remains,
                ' and the last 1 to 8 bytes go to TransformFinalBlock, which removes the padding.
                ' With 24 ciphertext bytes after a 20-byte header, the loop reads at 20 and 28,
                ' and the final call gets bytes 36 to 43.
                While startPos + bin < inputStream.Length
                    Dim r As Integer = inputStream.Read(buffer, 0, bin)
                    ' decCount can be smaller than a block, because the decryptor may hold back
                    ' its latest block until the final call.
                    Dim decCount As Integer = descsp.TransformBlock(buffer, 0, bin, intodes, 0)
                    memoryStream1.Write(intodes, 0, decCount)
                    startPos += bin
                End While

                Dim lastCount As Integer = inputStream.Read(buffer, 0, CInt(inputStream.Length - startPos))

                Dim finalBytes As Byte() = descsp.TransformFinalBlock(buffer, 0, CInt(inputStream.Length - startPos))
                memoryStream1.Write(finalBytes, 0, finalBytes.Length)

                returnedStream = memoryStream1
                returnedStream.Position = 0

                rawStream = memoryStream1
            End If

            If rawStream IsNot Nothing Then Return rawStream.ToArray()

            ' Unencrypted input is returned as every byte from the current position, just after
            ' the header, to the end.
            Dim res As Byte() = New [Byte](CInt(inputStream.Length - inputStream.Position) - 1) {}
            inputStream.Read(res, 0, res.Length)
            Return res
        End Function

    End Class
End Namespace
