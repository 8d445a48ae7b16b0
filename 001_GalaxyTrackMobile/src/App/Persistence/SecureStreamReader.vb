Imports System.IO
Imports System.Security.Cryptography
Imports System.Reflection

Namespace App.Persistence
''' <summary>
''' Turns a stream that starts with a four-byte header into bytes: bit 0x2 of the first byte selects
''' DES decryption with an IV and key that follow the header, otherwise the bytes after the header
''' are returned as they are.
''' </summary>
Friend NotInheritable Class SecureStreamReader

#Region " Static (Shared) Variables and constructor "

    ''' <summary>
    ''' Guards the shared s_buffer, so decryption by several threads must go through DecryptStream,
    ''' which takes this lock.
    ''' </summary>
    Private Shared ReadOnly s_syncRoot As Object

    ''' <summary>
    ''' Reused across calls; only its Position is reset before each decryption.
    ''' </summary>
    Private Shared ReadOnly s_buffer As MemoryStream = Nothing
    Private Shared ReadOnly s_result As MemoryStream = Nothing

    Private Shared ReadOnly s_maxCapacity As Integer = Int32.MaxValue
    Private Shared ReadOnly s_minCapacity As Integer = Int32.MinValue

    Private Shared ReadOnly s_dataKey As Byte

    Shared Sub New()
        s_buffer = New MemoryStream(0)
        s_result = New MemoryStream(0)
        s_syncRoot = New Object()
    End Sub

#End Region


#Region " Methods "

    Public Sub New()
        MyBase.New()
    End Sub

    Private Shared Function GetAssemblySimpleName(ByVal targetAssembly As Assembly) As String
        Dim assemblyName As String = targetAssembly.FullName

        Dim commaIndex As Integer = assemblyName.IndexOf(","c)
        If commaIndex >= 0 Then
            assemblyName = assemblyName.Substring(0, commaIndex)
        End If

        Return assemblyName
    End Function

    ''' <summary>
    ''' Returns the token bytes in the order they are written in the assembly name, or Nothing for
    ''' an unsigned assembly, a missing token or any parsing error.
    ''' </summary>
    Private Shared Function GetPublicKeyToken(ByVal targetAssembly As Assembly) As Byte()
        Try
            ' Fully Qualified Assembly Name
            Dim fullName As String = targetAssembly.FullName

            ' Public key token is always the last item in the full name
            ' Find it by searching for "PublicKeyToken=", and grabbing
            ' everything after the equals sign
            Dim tokenStart As Integer

            tokenStart = fullName.IndexOf("PublicKeyToken=")

            If (tokenStart < 0) Then
                ' Only these two spellings are searched, so a token key in any other case is
                ' treated as missing.
                tokenStart = fullName.IndexOf("publickeytoken=")
            End If

            If (tokenStart < 0) Then
                Return Nothing
            End If

            ' Now simply add 15 to the index, at which point we
            ' should be at the beginning of the actual public key token
            tokenStart += 15
            ' Unsigned assemblies show "PublicKeyToken=null", which is caught by its first letter.
            If fullName.Chars(tokenStart) = "n"c OrElse fullName.Chars(tokenStart) = "N"c Then
                Return Nothing
            End If

            ' Extract the public key token from the full name
            Dim tokenText As String = fullName.Substring(tokenStart, 16)

            ' Convert the public key token to a long
            Dim tokenValue As Long = Long.Parse(tokenText, System.Globalization.NumberStyles.HexNumber)

            ' Finally I need to reverse the byte array when using BitConverter
            ' because sortedKeyToken is raw, original keytoken, which CLR reversed
            ' to little endian.
            Dim tokenBytes As Byte() = BitConverter.GetBytes(tokenValue)
            ' For the text 0123456789abcdef, BitConverter on a little-endian device gives EF CD AB
            ' 89 67 45 23 01; reversing restores 01 23 45 67 89 AB CD EF, the order of the text.
            Array.Reverse(tokenBytes)

            Return tokenBytes
        Catch
        End Try

        Return Nothing
    End Function

    Friend Shared Function DecryptStream(ByVal stream As Stream) As Byte()
        SyncLock s_syncRoot
            Return DecryptStreamCore(97, stream)
        End SyncLock
    End Function

    Friend Shared Function DecryptStreamDefault(ByVal seed As Long, ByVal stream As Stream) As Byte()
        Return DecryptStream(stream)
    End Function

    Friend Shared Function DecryptStreamCore(ByVal seed As Long, ByVal stream As Stream) As Byte()
        Dim workStream As System.IO.Stream = stream

        Dim decrypted As IO.MemoryStream = Nothing
        ' ReadByte returns -1 at the end of the stream, and converting that to UShort throws
        ' OverflowException, so an empty stream fails here.
        Dim flags As UShort = CType(stream.ReadByte(), UShort)
        flags = CType(Not flags, UShort)
        flags = CType(Not flags, UShort)

        ' Skips the other three header bytes, leaving the stream at the IV or at the payload.
        For i As Integer = 1 To 3
            stream.ReadByte()
        Next

        ' A first byte of 0x03 selects decryption, and 0x01 returns the payload raw.
        If 0 <> (flags And &H2) Then
            Dim des As DESCryptoServiceProvider = New DESCryptoServiceProvider()

            Dim iv As Byte() = New Byte(8 - 1) {}
            stream.Read(iv, 0, 8)
            des.IV = iv

            Dim keyBytes As Byte() = New Byte(8 - 1) {}
            Dim bytesRead As Integer = stream.Read(keyBytes, 0, 8)
            Dim allZero As Boolean = True
            For Each b As Byte In keyBytes
                If b <> 0 Then
                    allZero = False
                    Exit For
                End If
            Next

            ' If the stored key is all zeros, the executing assembly's token is used instead; for
            ' an unsigned assembly that is Nothing, and setting the key then throws.
            If allZero Then
                keyBytes = GetPublicKeyToken(System.Reflection.Assembly.GetExecutingAssembly())
            End If

            des.Key = keyBytes

            If s_buffer Is Nothing Then
                If s_maxCapacity = Int32.MaxValue Then
                    s_buffer.Capacity = CType(stream.Length, Integer)
                Else
                    s_buffer.Capacity = s_maxCapacity
                End If
            End If

            s_buffer.Position = 0
            Dim outputBlockSize As Integer
            Dim finalRead As Integer

            Dim transform As ICryptoTransform = des.CreateDecryptor()
            Dim inputBlockSize As Integer = transform.InputBlockSize
            outputBlockSize = transform.OutputBlockSize
            Dim outputBlock As Byte() = New Byte(transform.OutputBlockSize - 1) {}
            Dim inputBlock As Byte() = New Byte(transform.InputBlockSize - 1) {}
            Dim position As Integer = CInt(stream.Position)
            Dim transformed As Integer
            ' The strict comparison always holds back the last block for TransformFinalBlock,
            ' which removes the padding. With payload starting at 20 and length 44, two blocks
            ' pass here and the last 8 bytes go to the final call. The stream must be seekable and
            ' its Position must match the bytes read.
            While position + inputBlockSize < stream.Length
                Dim blockRead As Integer = stream.Read(inputBlock, 0, inputBlockSize)
                transformed = transform.TransformBlock(inputBlock, 0, inputBlockSize, outputBlock, 0)
                s_buffer.Write(outputBlock, 0, transformed)
                position += inputBlockSize
            End While

            finalRead = stream.Read(inputBlock, 0, CInt(stream.Length - position))

            Dim finalBlock As Byte() = transform.TransformFinalBlock(inputBlock, 0, CInt(stream.Length - position))
            s_buffer.Write(finalBlock, 0, finalBlock.Length)
            workStream = s_buffer
            workStream.Position = 0
            decrypted = s_buffer

        End If

        If decrypted IsNot Nothing Then
            ' ToArray copies the bytes, so the caller does not share s_buffer.
            Return decrypted.ToArray()
        End If

        ' An unencrypted stream holding only the header gives an empty array.
        Dim remaining As Byte() = New Byte(stream.Length - stream.Position - 1) {}

        stream.Read(remaining, 0, remaining.Length)

        Return remaining
    End Function

#End Region

End Class
End Namespace
