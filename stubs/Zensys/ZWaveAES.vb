' Stand-in for the outside Z-Wave utility library's AES helpers (namespace ZWaveUtil) that the S0
' security layer (017_Scheduler/src/ZWSecurity) uses, written over the framework's AES.

Imports System.Security.Cryptography

Namespace ZWaveUtil

    ''' <summary>
    ''' AES-128 building blocks of Z-Wave S0 security: single-block ECB (key derivation, the
    ''' pseudo-random generator), OFB (payload encryption) and CBC-MAC (authentication tag).
    ''' </summary>
    Public Class ZWaveAES

        Private Const BLOCK As Integer = 16

        ''' <summary>
        ''' A 16-byte block filled with one value (&amp;H55 gives the authentication-key seed,
        ''' &amp;HAA the encryption-key seed).
        ''' </summary>
        Public Shared Function RepeatByte16(ByVal value As Byte) As Byte()
            Dim ret(BLOCK - 1) As Byte
            For i As Integer = 0 To BLOCK - 1
                ret(i) = value
            Next
            Return ret
        End Function

        ''' <summary>
        ''' Encrypts the first 16 bytes of input with key and writes them into output, which must
        ''' hold at least 16 bytes.
        ''' </summary>
        Public Sub AES_ECB(ByVal key() As Byte, ByVal input() As Byte, ByVal output() As Byte)
            Using enc As ICryptoTransform = Encryptor(key)
                enc.TransformBlock(input, 0, BLOCK, output, 0)
            End Using
        End Sub

        ''' <summary>
        ''' Output-feedback mode: data is XORed in place with the key stream AES(IV), AES(AES(IV)) …
        ''' The same call encrypts and decrypts. The IV array is left as it was unless keepStream is
        ''' True; then it receives the last key-stream block, so a following call carries on the
        ''' stream.
        ''' </summary>
        Public Sub AES_OFB(ByVal key() As Byte, ByVal IV() As Byte, ByVal data() As Byte, ByVal keepStream As Boolean)
            Dim stream(BLOCK - 1) As Byte
            Array.Copy(IV, stream, BLOCK)
            Using enc As ICryptoTransform = Encryptor(key)
                For pos As Integer = 0 To data.Length - 1
                    If pos Mod BLOCK = 0 Then enc.TransformBlock(stream, 0, BLOCK, stream, 0)
                    data(pos) = data(pos) Xor stream(pos Mod BLOCK)
                Next
            End Using
            If keepStream Then Array.Copy(stream, IV, BLOCK)
        End Sub

        ''' <summary>
        ''' CBC-MAC over header followed by data, zero-padded to whole blocks, with a zero start
        ''' vector. The 16-byte result goes into MAC; S0 sends its first 8 bytes as the tag.
        ''' </summary>
        Public Sub AES_CBCMAC(ByVal key() As Byte, ByVal header() As Byte, ByVal data() As Byte, ByVal MAC() As Byte)
            Dim headLen As Integer = If(header Is Nothing, 0, header.Length)
            Dim dataLen As Integer = If(data Is Nothing, 0, data.Length)
            Dim total As Integer = headLen + dataLen
            Dim padded(Math.Max(1, (total + BLOCK - 1) \ BLOCK) * BLOCK - 1) As Byte
            If headLen > 0 Then Array.Copy(header, 0, padded, 0, headLen)
            If dataLen > 0 Then Array.Copy(data, 0, padded, headLen, dataLen)

            Dim state(BLOCK - 1) As Byte
            Using enc As ICryptoTransform = Encryptor(key)
                For blk As Integer = 0 To padded.Length - 1 Step BLOCK
                    For i As Integer = 0 To BLOCK - 1
                        state(i) = state(i) Xor padded(blk + i)
                    Next
                    enc.TransformBlock(state, 0, BLOCK, state, 0)
                Next
            End Using
            Array.Copy(state, MAC, Math.Min(BLOCK, MAC.Length))
        End Sub

        ''' <summary>
        ''' Raw AES-128 block encryption with key (ECB, no padding); the modes above are built on it.
        ''' </summary>
        Private Shared Function Encryptor(ByVal key() As Byte) As ICryptoTransform
            Dim alg As Aes = Aes.Create()
            alg.Mode = CipherMode.ECB
            alg.Padding = PaddingMode.None
            Return alg.CreateEncryptor(key, New Byte(BLOCK - 1) {})
        End Function

    End Class

    ''' <summary>
    ''' The fields that S0 authenticates besides the encrypted payload: the 16-byte IV (sender
    ''' nonce followed by receiver nonce), the security header (the command byte), sender and
    ''' receiver node ids and the payload length.
    ''' </summary>
    Public Class ZWaveSecurityAuthData
        Public IV() As Byte = New Byte(15) {}
        Public SH As Byte
        Public SenderNodeId As Byte
        Public ReceiverNodeId As Byte
        Public PayloadLength As Byte

        ''' <summary>
        ''' IV, SH, sender id, receiver id, payload length: the header block of the CBC-MAC.
        ''' </summary>
        Public Function ToByteArray() As Byte()
            Dim ret(IV.Length + 3) As Byte
            IV.CopyTo(ret, 0)
            ret(IV.Length) = SH
            ret(IV.Length + 1) = SenderNodeId
            ret(IV.Length + 2) = ReceiverNodeId
            ret(IV.Length + 3) = PayloadLength
            Return ret
        End Function
    End Class

End Namespace
