' Manages the one-time values used by secure messaging: a table of nonces issued locally, one
' nonce received from another node, and the state of a pending nonce request, all aged by a 100 ms
' timer. MakeInternalNonce fills a table slot from PRNG output placed in the shared AuthData.IV.
' GetInternalNonce later finds that slot by its first byte, copies it into IV bytes 8–15 and
' clears the node's slots. RegisterExternalNonce stores a received nonce, and GetExternalNonce
' copies it into the same IV range and consumes it. ZWavePRNG turns 32 random bytes into a 16-byte
' AES-based state that it advances with each 8-byte output.
Namespace ZWSecurity
    Friend Class ZWaveNonces
        Public Event APINonceRequestCompletedEvent As EventHandler(Of TXStatusEventArgs)
        Public Event APINonceCompletedEvent As EventHandler(Of TXStatusEventArgs)
        Public Shared INTERNAL_NONCE_TABLE_SIZE As Integer = 128
        ''' <summary>
        ''' Lifetimes are counted in timer ticks, so with the 100 ms interval set in the
        ''' constructor, 60 ticks is about six seconds.
        ''' </summary>
        Public Shared INTERNAL_NONCE_LIFE As Integer = 60
        Public Shared EXTERNAL_NONCE_LIFE As Integer = 60
        Public Shared NONCE_REQUEST_TIMEOUT As Integer = 100
        ''' <summary>
        ''' 255 marks "no node" for the external nonce and for the pending request.
        ''' </summary>
        Public Shared ILLEGAL_NODE_ID As Byte = 255
        ''' <summary>
        ''' A slot counts as free when its first nonce byte is 0, which is also why 0 is never
        ''' issued as a nonce identifier.
        ''' </summary>
        Private internalNonceList As InternalNonceList() =
            New InternalNonceList(INTERNAL_NONCE_TABLE_SIZE - 1) {}
        Private externalNonce As Byte() = New Byte(7) {}
        Private externalNonceNodeId As Integer
        Private externalNonceLifeLeft As Integer
        Public NonceRequestData As Byte()
        Public NonceRequestLength As Integer
        Public NonceRequestNodeId As Integer
        Public NonceRequestLifeLeft As Integer
        Public NoncePacket As Byte() = New Byte(7) {}
        Private nonce_Timer As System.Timers.Timer
        Private securityAPI As ZWaveSecurityAPI

        ''' <summary>
        ''' Every slot gets its own 8-byte buffer so later nonce(0) reads never meet Nothing; new
        ''' arrays are zero-filled, so all slots start free. The timer starts at once and ticks on
        ''' its own.
        ''' </summary>
        Public Sub New(ByVal securityAPI As ZWaveSecurityAPI)
            Me.securityAPI = securityAPI
            Me.internalNonceList = New InternalNonceList(INTERNAL_NONCE_TABLE_SIZE - 1) {}
            For index As Integer = 0 To Me.internalNonceList.Length - 1
                Me.internalNonceList(index).nonce = New Byte(7) {}
            Next index
            Me.externalNonceNodeId = ILLEGAL_NODE_ID
            Me.NonceRequestNodeId = ILLEGAL_NODE_ID
            Me.NoncePacket(1) = 0
            Me.nonce_Timer = New System.Timers.Timer
            AddHandler Me.nonce_Timer.Elapsed, AddressOf Me.nonce_Timer_Tick
            Me.nonce_Timer.Interval = 100
            Me.nonce_Timer.Enabled = True
        End Sub

        ''' <summary>
        ''' Clears both the received nonce and the pending request whatever the status was, then
        ''' reports that status.
        ''' </summary>
        Public Sub NonceCompleted(ByVal txStatus As Communication.TXStatus)
            Me.NoncePacket(1) = 0
            Me.externalNonceNodeId = ILLEGAL_NODE_ID
            Me.NonceRequestNodeId = ILLEGAL_NODE_ID
            RaiseEvent APINonceCompletedEvent(Me, New TXStatusEventArgs(txStatus))
        End Sub

        ''' <summary>
        ''' On success the pending request is kept, so it ends when RegisterExternalNonce sees a
        ''' reply from that node or when its lifetime runs out. On failure it is dropped at once.
        ''' </summary>
        Public Sub NonceRequestCompleted(ByVal txStatus__1 As Communication.TXStatus)
            If txStatus__1 = Communication.TXStatus.CompleteOk Then
                RaiseEvent APINonceRequestCompletedEvent(Me, New TXStatusEventArgs(txStatus__1))
            Else
                Me.NonceRequestNodeId = ILLEGAL_NODE_ID
                RaiseEvent APINonceRequestCompletedEvent(Me, New TXStatusEventArgs(txStatus__1))
            End If
        End Sub

        ''' <summary>
        ''' Each counter is checked for exactly 0 and then decremented, so it keeps going negative
        ''' afterwards. A slot stamped with 60 is freed on the 61st tick, when the check sees 0, and
        ''' holds -1 after that tick.
        ''' </summary>
        Private Sub nonce_Timer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs)
            For i As Integer = 0 To Me.internalNonceList.Length - 1
                If (Me.internalNonceList(i).lifeLeft = 0) AndAlso
                    Not (Me.internalNonceList(i).nonce Is Nothing) Then
                    Me.internalNonceList(i).nonce(0) = 0
                End If
                Me.internalNonceList(i).lifeLeft -= 1
            Next i
            If Me.externalNonceLifeLeft = 0 Then
                Me.externalNonceNodeId = ILLEGAL_NODE_ID
            End If
            Me.externalNonceLifeLeft -= 1
            If (Me.NonceRequestLifeLeft = 0) AndAlso
                (Me.NonceRequestNodeId <> ILLEGAL_NODE_ID) Then
                Me.NonceRequestNodeId = ILLEGAL_NODE_ID
            End If
            Me.NonceRequestLifeLeft -= 1
        End Sub

        ''' <summary>
        ''' Picks the first free slot. With none free, it picks the slot with the smallest lifeLeft,
        ''' taking the earliest on a tie: lives 10, 3, 3 select index 1.
        ''' </summary>
        Public Function MakeInternalNonce(ByVal nodeId As Byte) As Byte()
            Dim result As Byte() = New Byte(7) {}
            Dim height As Integer = 255
            Dim index As Integer = 0
            For iNonce As Integer = 0 To Me.internalNonceList.Length - 1
                If Me.internalNonceList(iNonce).nonce(0) = 0 Then
                    index = iNonce
                    Exit For
                ElseIf Me.internalNonceList(iNonce).lifeLeft < height Then
                    height = Me.internalNonceList(iNonce).lifeLeft
                    index = iNonce
                End If
            Next iNonce
            ' The chosen slot's old first byte is cleared so the uniqueness loop below does not
            ' compare against the value being replaced.
            Me.internalNonceList(index).nonce(0) = 0
            ' Draws again until IV(0) is non-zero and differs from the first byte of every other
            ' slot. That makes the first byte a unique lookup key for GetInternalNonce.
            Do
                ZWaveSecurityAPI.PRNG.PRNGOutput(ZWaveSecurityAPI.AuthData.IV)
                For i As Integer = 0 To Me.internalNonceList.Length - 1
                    If (ZWaveSecurityAPI.AuthData.IV(0) = Me.internalNonceList(i).nonce(0)) Then
                        ZWaveSecurityAPI.AuthData.IV(0) = 0
                    End If
                Next i
            Loop While ZWaveSecurityAPI.AuthData.IV(0) = 0
            ' The slot records its owner and a fresh lifetime; the 8 bytes go both into the table
            ' and into a separate array returned to the caller.
            Me.internalNonceList(index).lifeLeft = INTERNAL_NONCE_LIFE
            Me.internalNonceList(index).nodeId = nodeId
            Dim index2 As Integer = 0
            Do
                Me.internalNonceList(index).nonce(index2) = ZWaveSecurityAPI.AuthData.IV(index2)
                result(index2) = ZWaveSecurityAPI.AuthData.IV(index2)
                index2 += 1
            Loop While index2 <= 7
            Return result
        End Function

        ''' <summary>
        ''' Id 0 is rejected because it would match free slots. A match copies the nonce into IV
        ''' bytes 8–15. Then every slot issued to the same node is cleared, the matched one
        ''' included, so a nonce verifies once only. A false result means no slot with that first
        ''' byte is held.
        ''' </summary>
        Public Function GetInternalNonce(ByVal receiversNonceId As Byte) As Boolean
            If receiversNonceId = 0 Then
                Return False
            End If
            For i As Integer = 0 To Me.internalNonceList.Length - 1
                If (Me.internalNonceList(i).nonce(0) = receiversNonceId) Then
                    Dim index As Integer = 8
                    Do
                        ZWaveSecurityAPI.AuthData.IV(index) = Me.internalNonceList(i).nonce(index - 8)
                        index += 1
                    Loop While index <= 15

                    For j As Integer = 0 To Me.internalNonceList.Length - 1
                        If (Me.internalNonceList(j).nodeId = Me.internalNonceList(i).nodeId) Then
                            Me.internalNonceList(j).nonce(0) = 0
                        End If
                    Next j
                    Return True
                End If
            Next i
            Return False
        End Function

        ''' <summary>
        ''' Overwrites any earlier received nonce, from any node, because only one is kept. CopyTo
        ''' copies the caller's bytes, so a nonce longer than 8 bytes makes it throw. A reply from
        ''' the node with the pending request ends that request.
        ''' </summary>
        Public Sub RegisterExternalNonce(ByVal nodeId As Byte, ByVal nonce As Byte())
            nonce.CopyTo(Me.externalNonce, 0)
            Me.externalNonceNodeId = nodeId
            Me.externalNonceLifeLeft = EXTERNAL_NONCE_LIFE
            If nodeId = Me.NonceRequestNodeId Then
                Me.NonceRequestNodeId = ILLEGAL_NODE_ID
            End If
        End Sub

        ''' <summary>
        ''' Returns the nonce's first byte as its identifier, or 0 if none is held for this node. A
        ''' successful call consumes the nonce.
        ''' </summary>
        Public Function GetExternalNonce(ByVal nodeId As Byte) As Byte
            If nodeId = Me.externalNonceNodeId Then
                Dim index As Integer = 8
                Do
                    ZWaveSecurityAPI.AuthData.IV(index) = Me.externalNonce(index - 8)
                    index += 1
                Loop While index <= 15
                Me.externalNonceNodeId = ILLEGAL_NODE_ID
                Return Me.externalNonce(0)
            End If
            Return 0
        End Function
    End Class

    Public Class ZWavePRNG
        Dim AESEngine As ZWaveUtil.ZWaveAES
        Private innerState As Byte()
        Private K1 As Byte() = New Byte(15) {}
        Private K2 As Byte() = New Byte(15) {}
        Private H0 As Byte() = New Byte(15) {}
        Private H1 As Byte() = New Byte(15) {}
        Private H2 As Byte() = New Byte(15) {}
        Private zwApplicationLayer As Communication.IApplicationLayer
        Private R As System.Security.Cryptography.RandomNumberGenerator

        Public Sub New()
            R = System.Security.Cryptography.RandomNumberGenerator.Create()
            AESEngine = New ZWaveUtil.ZWaveAES
            innerState = New Byte(15) {}
            PRNGUpdate()
        End Sub

        ''' <summary>
        ''' Gets 32 random bytes from RandomNumberGenerator when the firmware reports "3.68".
        ''' Otherwise it asks the controller and falls back to RandomNumberGenerator if that call
        ''' returns False. Without a controller object, whatever RandomBuffer already holds is used,
        ''' and it throws if that is Nothing.
        ''' </summary>
        Public Sub PRNGUpdate()
            Dim buffer As Byte()
            If (Not (Global_Vars.gZwave Is Nothing)) AndAlso Not (Global_Vars.gZwave.zwave1 Is Nothing) Then

                If (Global_Vars.gZwave.zwave1.FWVersion Is Nothing) Then
                    Global_Vars.gZwave.zwave1.FWVersion = ""
                End If
                If (Global_Vars.gZwave.zwave1.FWVersion = "3.68") Then
                    Dim buffer1(31) As Byte
                    R.GetBytes(buffer1)
                    ZWaveSecurityAPI.RandomBuffer = buffer1
                Else
                    If Global_Vars.gZwave.zwave1.FUNC_ID_ZW_GetRandomWord(32) = False Then
                        Dim buffer1(31) As Byte
                        R.GetBytes(buffer1)
                        ZWaveSecurityAPI.RandomBuffer = buffer1
                    End If
                End If
            End If

            If ZWaveSecurityAPI.RandomBuffer Is Nothing Then
                Throw New SecurityAPIException(
                    "Hardware (2) failed to produce a random word.")
            Else
                buffer = ZWaveSecurityAPI.RandomBuffer
            End If

            ' The first 16 bytes fill K1 and the rest fill K2. A buffer over 32 bytes runs past K2
            ' and throws, and a shorter one leaves earlier key bytes in place.
            For i As Integer = 0 To buffer.Length - 1
                If i < 16 Then
                    K1(i) = buffer(i)
                Else
                    K2(i - 16) = buffer(i)
                End If
            Next i
            ' Two chained AES steps, each XORed with its own input, hash the constant block under
            ' K1 and then K2 into H2.
            H0 = New Byte(15) {&HA5, &HA5, &HA5, &HA5, &HA5, &HA5, &HA5, &HA5, &HA5, &HA5, &HA5, &HA5, &HA5, &HA5,
                                &HA5, &HA5}
            AESEngine.AES_ECB(K1, H0, H1)
            For i As Integer = 0 To H1.Length - 1
                H1(i) = H1(i) Xor H0(i)
            Next i
            AESEngine.AES_ECB(K2, H1, H2)
            For i As Integer = 0 To H2.Length - 1
                H2(i) = H2(i) Xor H1(i)
            Next i

            ' The old state is XORed with H2 and run through AES with a constant block, so each
            ' reseed depends on all earlier seeds as well as the new random bytes.
            Dim buffer0 As Byte() = New Byte(15) {}
            For i As Integer = 0 To innerState.Length - 1
                buffer0(i) = innerState(i) Xor H2(i)
            Next i
            Dim buffer2 As Byte() = New Byte(15) {&H36, &H36, &H36, &H36, &H36, &H36, &H36, &H36, &H36, &H36, &H36, &H36, &H36, &H36,
                                &H36, &H36}

            innerState = New Byte(15) {}
            AESEngine.AES_ECB(buffer0, buffer2, innerState)
        End Sub

        ''' <summary>
        ''' The caller gets the first 8 bytes of an AES step over the state and a constant block.
        ''' The state is then moved forward with a different constant, so successive calls give
        ''' different bytes. The output array needs at least 8 bytes and is returned as passed in.
        ''' </summary>
        Public Function PRNGOutput(ByVal output As Byte()) As Byte()
            Dim buffer As Byte() = New Byte(15) {}
            H0 = New Byte(15) {&HA5, &HA5, &HA5, &HA5, &HA5, &HA5, &HA5, &HA5, &HA5, &HA5, &HA5, &HA5, &HA5, &HA5,
                               &HA5, &HA5}

            AESEngine.AES_ECB(innerState, H0, buffer)
            Dim buffer3 As Byte() = New Byte(15) {&H36, &H36, &H36, &H36, &H36, &H36, &H36, &H36,
                               &H36, &H36, &H36, &H36, &H36, &H36, &H36, &H36}
            Dim buffer2 As Byte()
            ' The old state is copied first so it can serve as input while a fresh array takes the
            ' new state.
            ReDim buffer2(innerState.Length - 1)
            innerState.CopyTo(buffer2, 0)
            innerState = New Byte(15) {}
            AESEngine.AES_ECB(buffer2, buffer3, innerState)

            Dim index As Integer = 0
            Do
                output(index) = buffer(index)
                index += 1
            Loop While index <= 7
            Return output
        End Function
    End Class
End Namespace
