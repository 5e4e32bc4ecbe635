' Implements the Z-Wave security layer. It keeps a 16-byte network key, read from the config file
' or generated with the PRNG and saved there, and derives the encryption and authentication keys
' from it. It negotiates security schemes and temporary exchange keys with nodes being included,
' and wraps or unwraps encrypted frames. Outgoing data goes through ZW_SendDataSecure, which gets
' the receiver's nonce, encrypts with AES-OFB, adds a CBC-MAC tag and sends. Incoming security
' frames enter ProcessIncomingSecure, which answers nonce requests, verifies and decrypts
' encapsulated messages and passes the plaintext to the application command handler. Nonces,
' AuthData, the AES engine, the PRNG and the send queue are Shared across instances, and LoadKeys
' swaps encKey/authKey between network-derived and exchange-derived values, so the order of
' LoadKeys calls around a send decides which key protects a frame.
Imports Scheduler.ZWSecurity
Imports ZWaveUtil

Namespace ZWSecurity
    Public Class ZWaveSecurityAPI

        ''' <summary>
        ''' Set to True when a SECURITY_NETWORK_KEY_VERIFY arrives inside a decrypted encapsulation
        ''' (isSecure). Nothing in this class sets it back to False, so a caller that polls it must
        ''' clear it before starting a new key exchange.
        ''' </summary>
        Public NetworkKeyVerifyReceived As Boolean

#Region "Private Variables / Constants - Security"

        ''' <summary>
        ''' The key from which encKey is created from.
        ''' </summary>
        ''' <remarks></remarks>
        Private networkKey() As Byte = New Byte(15) {}

        ''' <summary>
        ''' This key is used to encrypt the payload.
        ''' </summary>
        ''' <remarks></remarks>
        Private encKey() As Byte = New Byte(15) {}

        ''' <summary>
        ''' This is the authentication key used to protect certain packets.
        ''' </summary>
        ''' <remarks></remarks>
        Private authKey() As Byte = New Byte(15) {}
        ''' <summary>
        ''' Twenty digits, each 0 to 7, drawn by NetworkKeyExchangeKeySet(True). They are packed two
        ''' per byte into temporaryExchangeKey, so only the low three bits of each entry carry
        ''' information.
        ''' </summary>
        Private temporaryOctalExchangeKey() As Byte = New Byte(19) {}
        ''' <summary>
        ''' Exchange key used while a node is being included. NetworkKeyExchangeKeySet fills bytes 0
        ''' to 9 from packed digit pairs and sets bytes 10 to 15 to zero. LoadKeys(verify, node)
        ''' derives authKey and encKey from it instead of from networkKey.
        ''' </summary>
        Private temporaryExchangeKey() As Byte = New Byte(15) {}
        ''' <summary>
        ''' Node whose exchange-derived keys were last installed by LoadKeys(False, node).
        ''' LoadKeys(True, node) takes effect only when its node matches this value. It is set to 0
        ''' by the exchange timer and before each encrypted send in ZW_SendDataSecure.
        ''' </summary>
        Private temporaryExchangeNodeId As Byte
        ''' <summary>
        ''' A System.Timers.Timer raises Elapsed on a thread-pool thread, so the handler that clears
        ''' temporaryExchangeNodeId can run at the same time as code on the caller's thread that
        ''' reads it.
        ''' </summary>
        Private temporaryExchangeKey_Timer As Timers.Timer

        Private m_supportedCommandClasses() As Byte
        Public Shared RandomBuffer() As Byte
        ''' <summary>
        ''' Local scheme number, 0, 1 or 2. ProcessIncomingSecure compares it with the scheme a node
        ''' reports to choose how the exchange key is set, and an inherit command can overwrite it.
        ''' </summary>
        Private m_securityScheme As Byte = &H0 ' means SECURITY_NO_SECURITY

        ''' <summary>
        ''' Get_Security_Header maps these values to the header bytes written into outgoing frames.
        ''' Any value outside the four members maps to 0.
        ''' </summary>
        Public Enum SecurityHeaderType
            Nonce_Request = 1
            Nonce = 2
            Message = 3
            Message_with_NReq = 4
        End Enum

#End Region

#Region "Public Properties"
        ''' <summary>
        ''' Read and written directly by the scheme negotiation in ProcessIncomingSecure, so a value
        ''' set here changes which branch SECURITY_SCHEME_GET and SECURITY_SCHEME_REPORT take.
        ''' </summary>
        Public Property SecurityScheme() As Byte
            Get
                Return m_securityScheme
            End Get
            Set(ByVal value As Byte)
                m_securityScheme = value
            End Set
        End Property


        ''' <summary>
        ''' The nonce management functions.
        ''' </summary>
        ''' <remarks></remarks>
        Private Shared Nonces As ZWaveNonces

        ''' <summary>
        ''' Contains Nonces Handling
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared AuthData As ZWaveSecurityAuthData

#End Region

#Region "Public Variables"
        ''' <summary>
        ''' Pseudorandom number generator.
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared PRNG As ZWavePRNG

        Public Shared Event APISendDataSecureCompletedEvent As EventHandler(Of TXStatusEventArgs)
        Public Shared Event APIApplicationCommandEvent As EventHandler(Of Communication.ApplicationCommandEventArgs)


#End Region

#Region "Public Methods"

        ''' <summary>
        ''' Returns the Shared queue itself, not a copy. Frames a caller enqueues here are sent
        ''' later by queue_Timer_Elapsed or by the nonce-report path in ProcessIncomingSecure, one
        ''' frame per trigger.
        ''' </summary>
        Public ReadOnly Property SecureSendQueue() As Queue(Of SecureQueue)
            Get
                SecureSendQueue = secureQueue
            End Get
        End Property

        ''' <summary>
        ''' Setup order: shared auth data and AES engine, then the PRNG, which throws
        ''' SecurityAPIException when unsupported. Next the network key is loaded or generated, the
        ''' derived keys are computed, the nonce manager is created and the two timers are started.
        ''' LoadKeys needs networkKey filled first, so these steps cannot be reordered.
        ''' </summary>
        Public Sub New()
            Dim bw As String

            ' AuthData is Shared, so building a second instance replaces the object every existing
            ' instance uses for MAC and IV data.
            AuthData = New ZWaveSecurityAuthData

            ' IV gets 16 bytes. Incoming encapsulated frames copy their 8-byte sender nonce into
            ' positions 0 to 7, and the whole array is passed to both AES_OFB and the MAC header.
            ReDim AuthData.IV(15)

            ' Instantiate our AES Engine Object
            AESEngine = New ZWaveUtil.ZWaveAES

            '
            ' Instantiate our Random Number Generator Object...
            ' It will raise an exception if the hardware RNG is not supported on the system
            '
            Try
                ' PRNG is Shared and is used later for new network keys and exchange-key digits,
                ' so a construction failure here leaves those paths without a generator.
                PRNG = New ZWavePRNG
            Catch ex As Communication.ApplicationLayerNotSupportedException
                Throw New SecurityAPIException("Hardware Random Number Generator not supported", ex)
            End Try

            ' Bring in our Secure Data Key from the INI File
            bw = ""
            ' "NOTHING" is passed as the fallback value. That string, and an empty result, both
            ' send the constructor down the generate-new-key branch.
            bw = Global_Utils.GetConfigSetting("AutoHome", "Z-Wave", "Key", "NOTHING")
            If String.IsNullOrEmpty(bw) Then
                bw = "NOTHING"
            End If
            ' Trim and ToUpper make "nothing", " Nothing " and similar spellings count as no
            ' stored key.
            If bw.Trim.ToUpper = "NOTHING" Then

                ' *No* network key Is stored, lets generate one ...
                Dim bltemp, bltemp2 As Byte()
                Dim i As Integer
                ' PRNGOutput fills the array it is given, and it is called here with 8-byte
                ' buffers. Two calls are combined to make one 16-byte key.
                ReDim bltemp(7)
                ReDim bltemp2(7)
                PRNG.PRNGOutput(bltemp)
                PRNG.PRNGOutput(bltemp2)

                ' Now Fill in our Network Key
                For i = 0 To 15
                    ' Bytes 0 to 7 come from bltemp and bytes 8 to 15 from bltemp2. For example, i
                    ' = 10 takes bltemp2(2).
                    If i > 7 Then
                        networkKey(i) = bltemp2(i - 8)
                    Else
                        networkKey(i) = bltemp(i)
                    End If
                Next

                ' Set the KEY in the INI File so it is saved and will be used from now.
                bw = ""

                ' These checks guard the later SaveKey and LoadKeys calls, which index networkKey
                ' from 0 to 15.
                If networkKey Is Nothing Then Throw New Exception("A new network key failed to be generated.")
                If networkKey.Length <> 16 Then Throw New Exception("A new network key was not generated at the proper length.")
                ' Persists the new key so the next start takes the LoadKey branch and keeps the
                ' same network.
                SaveKey()
            Else

                ' Network Key has already been defined, lets load it
                Dim bl As Byte() = LoadKey(bw)
                ' LoadKey throws on a wrong part count or bad hex and returns Nothing only for an
                ' empty string, so these checks are a second guard before networkKey is replaced.
                If bl Is Nothing Then Throw New Exception("LoadKey returned a NOTHING expression.")
                If bl.Length <> 16 Then Throw New Exception("LoadKey returned a key that was of an invalid length = " & bl.Length.ToString)
                ' The parsed array replaces the field reference. LoadKeys then derives encKey and
                ' authKey from it.
                networkKey = bl
            End If

            ' Load the rest of our keys
            LoadKeys()

            ' Initialize our Nonces Object
            Nonces = New ZWaveNonces(Me)

            'Initialize on Temp Exchange Key Timer which will throw it out of memory
            temporaryExchangeKey_Timer = New Timers.Timer
            ' The exchange timer is enabled, given an interval, started and then disabled again
            ' within the constructor. Its Elapsed handler also disables it after each run.
            temporaryExchangeKey_Timer.Enabled = False
            temporaryExchangeKey_Timer.AutoReset = True

            AddHandler temporaryExchangeKey_Timer.Elapsed, AddressOf temporaryExchangeKey_Timer_Elapsed

            'Set an initial timeout
            temporaryExchangeKey_Timer.Interval = 2500
            temporaryExchangeKey_Timer.Enabled = True
            temporaryExchangeKey_Timer.Start()

            'Then Disable the timer.
            temporaryExchangeKey_Timer.Enabled = False

            ' A Windows.Forms.Timer raises Tick through the message loop of the thread that
            ' created it, so queued secure sends run on that thread and only while it pumps
            ' messages.
            queue_Timer = New Windows.Forms.Timer
            queue_Timer.Enabled = False

            ' Add the event handler for secure queue handling.
            AddHandler queue_Timer.Tick, AddressOf queue_Timer_Elapsed

            ' Every 2 seconds, check if there are any pending messages in the secure queue.
            queue_Timer.Interval = (2 * 1000)
            ' At 2000 ms each tick dequeues at most one frame. A backlog of five frames therefore
            ' drains in about ten seconds unless nonce reports drain it faster.
            queue_Timer.Enabled = True
            queue_Timer.Start()

        End Sub
#End Region

#Region "Internal Functions - Nonce"

        ''' <summary>
        ''' Thin pass-through to the shared nonce manager. It returns the 8-byte nonce this
        ''' controller generates for the given node.
        ''' </summary>
        Public Function MakeInternalNonce(ByVal nodeId As Byte) As Byte()
            Return Nonces.MakeInternalNonce(nodeId)
        End Function

        ''' <summary>
        ''' Writes networkKey as 16 hex fields joined by "-". It must run after networkKey is final,
        ''' because the config value is what the constructor reads back on the next start.
        ''' </summary>
        Friend Sub SaveKey()
            Dim stxt As String = ""
            Dim i As Integer
            For i = 0 To 15
                If i <> 15 Then
                    ' Hex() adds no leading zero, so a byte of 5 is written as "5" and 171 as
                    ' "AB". LoadKey accepts one- or two-digit fields, so the round trip still
                    ' works.
                    stxt &= Hex(networkKey(i)) & "-"
                Else
                    stxt &= Hex(networkKey(i))
                End If
            Next

            ' Set the KEY in the INI File so it is saved and will be used from now.
            Global_Utils.SaveConfigSetting("AutoHome", "Z-Wave", "Key", stxt, False)

            Global_Utils.WriteMon("Z-Wave", "Z-Wave network key has been updated and saved.", "")
        End Sub

        ''' <summary>
        ''' Parses a stored key string into 16 bytes. It throws when the field count is not 16 or a
        ''' field is not valid hex, and returns Nothing for an empty input.
        ''' </summary>
        Private Function LoadKey(ByVal sInput As String) As Byte()
            If String.IsNullOrEmpty(sInput) Then Return Nothing
            Dim DelimChar As Char = "-"c
            ' The delimiter is picked by first match in this order: comma, colon, slash,
            ' semicolon, underscore, then space; dash is the default. A string holding both ":"
            ' and "-" is split on ":".
            If sInput.Contains(","c) Then
                DelimChar = ","c
            ElseIf sInput.Contains(":"c) Then
                DelimChar = ":"c
            ElseIf sInput.Contains("/"c) Then
                DelimChar = "/"c
            ElseIf sInput.Contains(";"c) Then
                DelimChar = ";"c
            ElseIf sInput.Contains("_"c) Then
                DelimChar = "_"c
            ElseIf sInput.Trim.Contains(" "c) Then
                DelimChar = " "c
            Else
            End If

            ' With the dash default and a string written by SaveKey, for example "1-AB-…", Split
            ' yields exactly 16 fields.
            Dim strTemp() As String = Split(sInput.Trim, DelimChar)
            If strTemp.Length <> 16 Then Throw New Exception("An attempt was made to load a network key string that appears invalid: " & sInput)
            Dim TempKey(15) As Byte

            Try
                For i As Integer = 0 To 15
                    ' Convert.ToByte with base 16 reads each trimmed field, so "0a" and "A" both
                    ' parse. A field over FF or a non-hex character throws and is rethrown with
                    ' the original message.
                    TempKey(i) = Convert.ToByte(strTemp(i).Trim, 16)
                Next
            Catch ex As Exception
                Throw New Exception("Loading network key string exception: " & ex.Message)
            End Try
            Return TempKey
        End Function

        ''' <summary>
        ''' Replaces the contents of networkKey in place with 16 fresh PRNG bytes and saves them. It
        ''' does not call LoadKeys, so encKey and authKey keep their old derivation until the next
        ''' LoadKeys() call, for example the one inside ZW_SendDataSecure.
        ''' </summary>
        Public Sub GenerateNetworkKey()

            ' Generate a NEW network key
            Dim bltemp(7), bltemp2(7) As Byte
            Dim i As Integer
            PRNG.PRNGOutput(bltemp)
            PRNG.PRNGOutput(bltemp2)

            ' Now Fill in our Network Key
            For i = 0 To 15
                ' Same split as in the constructor: indices 8 to 15 take bltemp2(i - 8), lower
                ' indices take bltemp(i).
                If i > 7 Then
                    networkKey(i) = bltemp2(i - 8)
                Else
                    networkKey(i) = bltemp(i)
                End If
            Next

            If networkKey Is Nothing Then Throw New Exception("A new network key failed to be generated.")
            If networkKey.Length <> 16 Then Throw New Exception("A new network key was not generated at the proper length.")
            Global_Utils.WriteZWSecureLog("KEY GENERATED")
            SaveKey()

        End Sub

#End Region

#Region "Queue Functions"

        ''' <summary>
        ''' Runs on every queue timer tick. It sends the oldest queued frame with the attempt count
        ''' and second-frame flag it was queued with, and discards the returned status.
        ''' </summary>
        Private Sub queue_Timer_Elapsed(ByVal sender As Object, ByVal e As System.EventArgs)

            If secureQueue.Count > 0 Then
                Dim frame As SecureQueue = secureQueue.Dequeue
                ZW_SendDataSecure(frame.nodeId, frame.data, frame.dataLength, frame.requestNonce, frame.transmitAttempt, frame.secondFrame, frame.ZWInterface)
            End If
        End Sub

        ''' <summary>
        ''' Ends the window in which LoadKeys(True, node) still applies the exchange-derived keys,
        ''' by clearing the node id the keys were bound to.
        ''' </summary>
        Private Sub temporaryExchangeKey_Timer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)

            temporaryExchangeNodeId = 0 'Erase the temporary ID
            temporaryExchangeKey_Timer.Enabled = False

        End Sub

#End Region

#Region "Public Methods - Security"
        ''' <summary>
        ''' Entry point for frames whose command class byte is the security class. Plain security
        ''' commands are handled here, and encapsulated messages are verified, decrypted,
        ''' reassembled if split, and then either passed back in with isSecure = True when the
        ''' plaintext is itself a security command, or handed to ApplicationCommandHandler_Stuffer.
        ''' Commands that must only be trusted after decryption check isSecure.
        ''' </summary>
        Public Sub ProcessIncomingSecure(ByVal AppFrame As Byte(), Optional ByVal isSecure As Boolean = False)
            ' Important: To be clear, this method manages duplicate decoding.
            ' The incoming APP_COMMAND_HANDLER messages have been decoded by ZWaveNodeChannel,
            ' and logged "Get Raw-bytes for report from node"
            ' However, that method does not deal with encrypted raw frames.
            ' Therefore, the ZWaveNodeChannel.Decode method, ignores a security header raw frame,
            ' and the next "Get Raw-bytes for report from node" entry is actually ENCRYPTED.
            ' This method then is the entry point for security related incoming messages.

            ' Triggered with a received frame of some type
            ' Either singlecast, multicast or broadcast.

            ' We must make sure that the key is set correctly so we can decode the message
            ' If we receive a frame from another Controller, use the Networkkey set for the zwave interface
            ' Else use the inclusion key to decode the message

            If IsNothing(AppFrame) Then
            Else

                ' Logged before any length check, so even frames later rejected as short appear in
                ' the secure log.
                Global_Utils.WriteZWSecureLog("ProcessIncomingSecure called with: " & ZwaveAPI.Debug_Frame(AppFrame))
                ' The frame needs at least the three header bytes read below. DataLen is not
                ' checked against AppFrame.Length, so a frame shorter than it claims throws in the
                ' copy loop, and that exception is not inside the later Try.
                If AppFrame.Length > 2 Then
                    ' Layout: byte 0 is the receive status, byte 1 the source node, byte 2 the
                    ' command length, and bytes 3 onward the command itself, starting with the
                    ' command class.
                    Dim Header As Byte = AppFrame(0)
                    Dim SrcId As Byte = AppFrame(1)
                    Dim DataLen As Byte = AppFrame(2)

                    Dim commandData As Byte() = Nothing
                    Dim CmdClass As Zensys.ZWave.CommandClasses.Types
                    Dim bUnknownCmdCls As Boolean = False
                    Dim cmd As Integer
                    Dim ZWInterface As ZwaveAPI = Nothing

                    ' The interface chosen for the source node supplies the local node id for MAC
                    ' checks and is passed to every reply sent from this method.
                    ZWInterface = ZWave_Utils.GetInterfaceZWAPI(SrcId)
                    If ZWInterface Is Nothing Then
                        Global_Utils.WriteZWSecureLog("----ProcessIncomingSecure: Source Node " & SrcId.ToString & " using INOPERABLE interface")
                        Global_Utils.fDEBUG_ZW("Z-Wave received a secure frame but it cannot be processed because the Z-Wave interface is inoperable.")
                        Global_Utils.WriteMon("Error", "Z-Wave received a secure frame but it cannot be processed because the Z-Wave interface is inoperable.", "")
                        Exit Sub
                    End If

                    Global_Utils.WriteZWSecureLog("----ProcessIncomingSecure: Source Node " & SrcId.ToString & " using interface: " & IIf(String.IsNullOrEmpty(ZWInterface.gFriendlyName), "Node " & ZWInterface.NodeID.ToString, ZWInterface.gFriendlyName))
                    Dim b As Byte = 0
                    ' When DataLen is 0, commandData stays Nothing and b stays 0. The later
                    ' commandData.Length test in the logging branch then throws before the
                    ' security Select is reached.
                    If DataLen > 0 Then
                        ReDim commandData(DataLen - 1)
                        For cmd = 0 To (DataLen - 1)
                            commandData(cmd) = AppFrame(3 + cmd)
                        Next
                        Try
                            ' Convert our Byte to the Security Command Type
                            CmdClass = commandData(0)
                        Catch ex As Exception
                            ' Don't process this command class - unknown
                            bUnknownCmdCls = True
                        End Try
                        ' b is the command byte inside the security class, such as scheme get,
                        ' nonce get or message encapsulation. It stays 0 for a one-byte command.
                        If commandData.Length > 1 Then b = commandData(1)
                    End If

                    Global_Utils.WriteZWSecureLog("----ProcessIncomingSecure: Datalen=" & DataLen.ToString & ", CmdClass=" & CmdClass.ToString)
                    Dim stxt As String = "Unknown frametype"

                    Dim u8_rxStatus As Communication.ReceiveStatus

                    ' Only the masked bits of the receive status choose the cast type, and that
                    ' choice is used for nothing but the local label.
                    u8_rxStatus = Header

                    If (u8_rxStatus And Communication.ReceiveStatus.Mask) = Communication.ReceiveStatus.Single Then
                        stxt = "singlecast"

                    ElseIf (u8_rxStatus And Communication.ReceiveStatus.Mask) = Communication.ReceiveStatus.Broad Then
                        stxt = "broadcast"

                    ElseIf (u8_rxStatus And Communication.ReceiveStatus.Mask) = Communication.ReceiveStatus.Multi Then
                        stxt = "multicast"

                    End If

                    ' Cast the value of the secured cmd class to an enumerated SECCMD
                    Dim SecCmdCls As ZW_Constants.ZW_CLASS_SECURITY = CType(-1, ZW_Constants.ZW_CLASS_SECURITY)
                    Try
                        SecCmdCls = CType(b, ZW_Constants.ZW_CLASS_SECURITY)
                    Catch ex As Exception
                        ' This will happen if b is a cmdclass NOT in the ZW_CLASS_SECURITY ennum
                        ' However, the code below will handle this event.
                    End Try

                    Global_Utils.fDEBUG_ZW("################################")
                    If bUnknownCmdCls Then
                        Global_Utils.fDEBUG_ZW("    Processing incoming secure packet, Class=UNKNOWN")
                        Global_Utils.WriteZWSecureLog("----ProcessIncomingSecure: Class=UNKNOWN")
                    ElseIf commandData.Length > 1 Then
                        Global_Utils.fDEBUG_ZW("    Processing incoming secure packet, Class=" & CmdClass.ToString & ", " & "Cmd=" & SecCmdCls.ToString & ", Data Len=" & commandData.Length.ToString)
                        Global_Utils.WriteZWSecureLog("----ProcessIncomingSecure: Class=" & CmdClass.ToString & ", " & "Cmd=" & SecCmdCls.ToString & ", Data Len=" & commandData.Length.ToString)
                    Else
                        Global_Utils.fDEBUG_ZW("    Processing incoming secure packet, Class=" & CmdClass.ToString & ", Cmd=(NO DATA)")
                        Global_Utils.WriteZWSecureLog("----ProcessIncomingSecure: Class=" & CmdClass.ToString & ", " & "Cmd=(NO DATA)")
                    End If
                    Global_Utils.fDEBUG_ZW("################################")

                    Try
                        ' Only the security command class is acted on. Every other class falls
                        ' through to the empty Case Else and the frame is dropped silently.
                        Select Case CmdClass
                            Case Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SECURITY

                                ' This first Select handles scheme negotiation, key set and
                                ' verify, and the supported-commands exchange. Nonce and
                                ' encapsulation commands are handled by the two Selects after it,
                                ' so a byte matching none of these cases still reaches them.
                                Select Case b

                                    Case ZW_Constants.ZW_CLASS_SECURITY.SECURITY_SCHEME_GET
                                        ' Byte 2 is the scheme the sender asks about. A command
                                        ' shorter than three bytes throws here, and the outer
                                        ' Catch logs it and drops the frame.
                                        Dim SecScheme As Byte = commandData(2)

                                        Select Case SecScheme

                                            ' If the local scheme is 0 or 1, the exchange key is
                                            ' set from a 2-byte array. That length fails the
                                            ' 20-digit test in NetworkKeyExchangeKeySet, so the
                                            ' key is not built from digits.
                                            Case 0 ' SECURITY_SCHEME_ZERO
                                                If m_securityScheme = 0 OrElse m_securityScheme = 1 Then
                                                    NetworkKeyExchangeKeySet(False, New Byte() {&H0, &H0})
                                                Else
                                                    Global_Utils.fDEBUG_ZW("No common security scheme: " & SecScheme.ToString)
                                                End If

                                            ' For scheme 2, a new random digit key is generated.
                                            ' The log text asks the operator to enter the key the
                                            ' node shows.
                                            Case 2
                                                If m_securityScheme = 1 OrElse m_securityScheme = 2 Then
                                                    NetworkKeyExchangeKeySet(True, Nothing)
                                                    Global_Utils.fDEBUG_ZW("Enter the key shown by the newly included node and press done")
                                                Else
                                                    Global_Utils.fDEBUG_ZW("No common security scheme: " & SecScheme.ToString)
                                                End If

                                            ' Scheme 1 generates a random key only when the local
                                            ' scheme is also 1. A local scheme of 0 falls back to
                                            ' the fixed-array path, and 2 is reported as having no
                                            ' common scheme.
                                            Case 1
                                                If m_securityScheme = 1 Then
                                                    NetworkKeyExchangeKeySet(True, Nothing)
                                                    Global_Utils.fDEBUG_ZW("Enter the key shown by the newly included node and press done")
                                                ElseIf m_securityScheme = 0 Then
                                                    NetworkKeyExchangeKeySet(False, New Byte() {&H0, &H0})
                                                Else
                                                    Global_Utils.fDEBUG_ZW("No common security scheme: " & SecScheme.ToString)
                                                End If

                                        End Select

                                        ' Reload the keys according to the selected security scheme.
                                        LoadKeys(False, SrcId)

                                        ' Above this, LoadKeys(False, SrcId) has already switched
                                        ' authKey and encKey to the exchange key for this node.
                                        ' The scheme report itself is sent raw, not encrypted, and
                                        ' carries m_securityScheme, which can be a scheme the
                                        ' requester did not ask for.
                                        Global_Vars.gZwave.SendRawBytesLocal_ZW(SrcId, Zensys.ZWave.FrameGenerator.Zw_SecuritySchemeReportFrame(m_securityScheme))

                                    ' Handled in full only on the first report from a node. After
                                    ' that the node sits in m_secureNodelist and later reports are
                                    ' only compared and logged.
                                    Case ZW_Constants.ZW_CLASS_SECURITY.SECURITY_SCHEME_REPORT

                                        Dim SecScheme As Byte

                                        ' m_secureNodelist only grows; no shown path removes a
                                        ' node. A node included again in the same session takes
                                        ' the else branch.
                                        If Not m_secureNodelist.Contains(SrcId) Then
                                            SecScheme = commandData(2)

                                            Select Case SecScheme

                                                ' NOTE: SECURITY_NO_SCHEME is currently equal to SECURITY_MODE_ZERO...
                                                Case 0
                                                    If m_securityScheme = 0 OrElse m_securityScheme = 1 Then
                                                        NetworkKeyExchangeKeySet(False, New Byte() {&H0, &H0})
                                                        ' NetworkKeySet sends the real network key encrypted
                                                        ' under the exchange key. It is called only on the
                                                        ' scheme-0 paths, while the scheme-1 and scheme-2
                                                        ' paths only log and wait for operator input.
                                                        NetworkKeySet(SrcId)
                                                    Else
                                                        Global_Utils.fDEBUG_ZW("No common security scheme: " & SecScheme.ToString)
                                                    End If

                                                Case 2
                                                    If m_securityScheme = 2 Then
                                                        Global_Utils.fDEBUG_ZW("Enter the key shown by the newly included node and press done")
                                                    Else
                                                        Global_Utils.fDEBUG_ZW("No common security scheme: " & SecScheme.ToString)
                                                    End If

                                                Case 1
                                                    If m_securityScheme = 1 OrElse m_securityScheme = 2 Then
                                                        Global_Utils.fDEBUG_ZW("Enter the key shown by the newly included node and press done")
                                                    ElseIf m_securityScheme = 0 Then
                                                        NetworkKeyExchangeKeySet(False, New Byte() {&H0, &H0})
                                                        NetworkKeySet(SrcId)
                                                    Else
                                                        Global_Utils.fDEBUG_ZW("No common security scheme: " & SecScheme.ToString)
                                                    End If

                                            End Select
                                            ' The node is added whether or not a common scheme was
                                            ' found, so a failed negotiation is not retried for
                                            ' that node.
                                            m_secureNodelist.Add(SrcId)
                                        Else
                                            ' A repeat report is only compared with the local
                                            ' scheme. A mismatch is logged but does not change any
                                            ' state.
                                            SecScheme = commandData(2)
                                            Global_Utils.fDEBUG_ZW("Newly included node reports following Security Scheme: " & SecScheme.ToString)
                                            If SecScheme <> m_securityScheme Then Global_Utils.fDEBUG_ZW("Newly included node fails to comply with our security scheme")
                                        End If


                                    Case ZW_Constants.ZW_CLASS_SECURITY.SECURITY_SCHEME_INHERIT

                                        ' Ignored unless it arrived inside a verified and
                                        ' decrypted encapsulation. That case sets isSecure through
                                        ' the recursive call.
                                        If isSecure Then

                                            Dim SecScheme As Byte = commandData(2)

                                            Select Case SecScheme

                                                Case 0
                                                    ' Inheriting 0 is allowed from local 0 or 1, and
                                                    ' inheriting 2 from local 1 or 2. Inheriting 1 keeps
                                                    ' local 1 and leaves any other local value
                                                    ' unchanged, logging only when the local scheme is
                                                    ' neither 0 nor 1.
                                                    If m_securityScheme = 0 OrElse m_securityScheme = 1 Then
                                                        m_securityScheme = 0
                                                    Else
                                                        Global_Utils.fDEBUG_ZW("Ilegal Scheme Inheritance: " & SecScheme.ToString)
                                                    End If

                                                Case 2
                                                    If m_securityScheme = 2 OrElse m_securityScheme = 1 Then
                                                        m_securityScheme = 2
                                                    Else
                                                        Global_Utils.fDEBUG_ZW("Ilegal Scheme Inheritance: " & SecScheme.ToString)
                                                    End If

                                                Case 1
                                                    If m_securityScheme = 1 Then
                                                    ElseIf m_securityScheme <> 0 Then
                                                        Global_Utils.fDEBUG_ZW("Ilegal Scheme Inheritance: " & SecScheme.ToString)
                                                    End If
                                            End Select

                                            ' The reply is encrypted through ZW_SendDataSecure
                                            ' with the possibly updated scheme. The report frame
                                            ' is generated twice, once for the data and once for
                                            ' its length.
                                            ZW_SendDataSecure(SrcId, Zensys.ZWave.FrameGenerator.Zw_SecuritySchemeReportFrame(m_securityScheme), CType(Zensys.ZWave.FrameGenerator.Zw_SecuritySchemeReportFrame(m_securityScheme).Length, Byte), False, 0, False, ZWInterface)
                                            Global_Utils.fDEBUG_ZW("Inherited Security Scheme from Including controller: " & m_securityScheme.ToString)
                                        End If
                                    Case ZW_Constants.ZW_CLASS_SECURITY.SECURITY_NETWORK_KEY_VERIFY
                                        If isSecure Then
                                            ' Indicate that a Network Verify Packet was sent from the node & Successfully received
                                            NetworkKeyVerifyReceived = True
                                            Global_Utils.fDEBUG_ZW("Received Valid Network Key Verify command from Node Id: " & SrcId.ToString)
                                        End If

                                    Case ZW_Constants.ZW_CLASS_SECURITY.SECURITY_NETWORK_KEY_SET

                                        ' The new key is trusted only from a decrypted frame.
                                        ' Bytes 2 to 17 of the command are the 16 key bytes, and a
                                        ' shorter command throws and is dropped by the outer
                                        ' Catch.
                                        If isSecure Then

                                            Dim NewNetworkKey As Byte() = New Byte(15) {}
                                            For cmd = 0 To 15
                                                NewNetworkKey(cmd) = commandData(2 + cmd)
                                            Next

                                            ' CopyTo writes into the existing networkKey array, so
                                            ' any reference to it held elsewhere sees the new key.
                                            NewNetworkKey.CopyTo(networkKey, 0)
                                            ' Network Key Has Changed, and needs to be Saved!
                                            LoadKeys()
                                            ' The order matters: LoadKeys() re-derives encKey and
                                            ' authKey from the new key before SaveKey persists it.
                                            ' The verify reply below is then encrypted under the
                                            ' new network key, not the exchange key.
                                            SaveKey()
                                            Global_Utils.fDEBUG_ZW("Network Key received")

                                            ' Send a Network Verify Packet
                                            ZW_SendDataSecure(SrcId, Zensys.ZWave.FrameGenerator.Zw_NetworkKeyVerifyFrame(), CType(Zensys.ZWave.FrameGenerator.Zw_NetworkKeyVerifyFrame.Length, Byte), False, 0, False, ZWInterface)
                                        End If

                                    Case ZW_Constants.ZW_CLASS_SECURITY.SECURITY_COMMANDS_SUPPORTED_GET
                                        ' The message is sent out encrypted
                                        If isSecure Then
                                            Dim SecureCommands As Byte() = Nothing
                                            Dim DummyArray As Byte() = Nothing
                                            Dim MarkByte As Byte
                                            ' The first ByRef argument receives the supported list
                                            ' and the second the controlled list. The returned
                                            ' byte is the total count including the mark, which
                                            ' the report frame builder takes first.
                                            Dim SecureCmdCount As Byte = Me.SupportedCommandClasses(DummyArray, SecureCommands, MarkByte)

                                            Dim suptArray As Byte() = Zensys.ZWave.FrameGenerator.Zw_SecurityCommandsSupportedReportFrame(SecureCmdCount, DummyArray, MarkByte, SecureCommands)
                                            Global_Utils.fDEBUG_ZW("Received SECURITY_COMMANDS_SUPPORTED_GET - sending list in response.")
                                            ' The list is only sent inside an encrypted frame, and
                                            ' only in answer to a request that was itself
                                            ' decrypted.
                                            ZW_SendDataSecure(SrcId, suptArray, CType(suptArray.Length, Byte), False, 0, False, ZWInterface)
                                        End If

                                    Case ZW_Constants.ZW_CLASS_SECURITY.SECURITY_COMMANDS_SUPPORTED_REPORT
                                        Global_Utils.WriteZWSecureLog("**** SECURITY_COMMANDS_SUPPORTED_REPORT: START - IsSecure=" & isSecure.ToString)
                                        If isSecure Then
                                            Dim s As New List(Of Zensys.ZWave.CommandClasses.Types)
                                            ' Class bytes start at index 3 of the command.
                                            ' Scanning stops at the mark byte, so classes listed
                                            ' after it are not recorded.
                                            For i As Integer = 3 To commandData.Length - 1
                                                Try
                                                    If commandData(i) = Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_MARK Then
                                                        Global_Utils.fDEBUG_ZW("SECURE command classes received MARK - import of command classes is STOPPING")
                                                        Exit For ' We have reached the MARK and do not support the mark feature
                                                    End If
                                                    ' The byte is added to the list before the enum
                                                    ' conversion used for logging, so a byte outside the
                                                    ' enum is already stored when that conversion
                                                    ' throws.
                                                    s.Add(commandData(i))
                                                    Global_Utils.WriteZWSecureLog("**** SECURITY_COMMANDS_SUPPORTED_REPORT: Supports..." & CType(commandData(i), Zensys.ZWave.CommandClasses.Types).ToString)
                                                Catch ex As Exception
                                                    ' byte is not a commandclass
                                                End Try
                                            Next
                                            Global_Utils.fDEBUG_ZW("Received SECURITY_COMMANDS_SUPPORTED_REPORT with length = " & s.Count.ToString)
                                            Global_Utils.WriteZWSecureLog("**** SECURITY_COMMANDS_SUPPORTED_REPORT: Total Count=" & s.Count.ToString)
                                            ' An empty list leaves the stored class information
                                            ' unchanged, but the frame is still passed to the
                                            ' command handler below.
                                            If s.Count > 0 Then
                                                ' Make sure to update the CURRENT original zwave nodes collection and the clone of it.
                                                Global_Vars.gZwave.zwave1.ZWNodes(SrcId).ClassesSupportedSecure = s.ToArray()
                                                Global_Vars.gZwave.zwave1.ZWNodes(SrcId).HaveSecureClassInfo = True
                                                ZWInterface.ZWNodes(SrcId).ClassesSupportedSecure = s.ToArray()
                                                ZWInterface.ZWNodes(SrcId).HaveSecureClassInfo = True

                                                Try
                                                    ' Check to see if an existing Zensys network device exists and set it's value there too.
                                                    Dim dc As Classes.DeviceClass = Nothing
                                                    ' A lookup failure is treated as no device. The
                                                    ' outer Try also swallows failures while setting the
                                                    ' device's secure class array, so node-table updates
                                                    ' above are kept either way.
                                                    Try
                                                        ' Sometimes the Zensys toolkit combined to different devices in one profile.
                                                        ' This causes "WORKING_001" to occur due to TWO devices associated with one profile.
                                                        dc = ZWave_Utils.Find_First_Device_Using_ZWave_NodeID(SrcId)
                                                    Catch ex As Exception
                                                        dc = Nothing
                                                    End Try
                                                    If Not dc Is Nothing Then
                                                        dc.ZWave_Classes_Set_Array_Secure = s.ToArray()
                                                    End If
                                                Catch ex As Exception

                                                End Try

                                            End If

                                            Global_Utils.WriteZWSecureLog("----ProcessIncomingSecure, SECURITY COMMANDS SUPPORTED REPORT: Passing the decrypted payload to the ApplicationCommandHandler")
                                            ' The original frame, not a rebuilt one, is forwarded
                                            ' so the command handler also sees the report.
                                            Global_Vars.gZwave.zwave1.ApplicationCommandHandler_Stuffer(AppFrame)

                                        End If

                                End Select

                                ' Stores the raw command byte as the security header in the shared
                                ' auth data. Every security command reaches this line, including
                                ' encapsulated ones, before their MAC is checked.
                                AuthData.SH = b

                                ' If this was a nonce request, send our internal nonce.
                                Select Case b
                                    ' Both a plain nonce get and an encapsulated message that asks
                                    ' for a nonce get a nonce report. The encapsulated case then
                                    ' also falls into the decrypt Select below.
                                    Case ZW_Constants.ZW_CLASS_SECURITY.SECURITY_NONCE_GET, ZW_Constants.ZW_CLASS_SECURITY.SECURITY_MESSAGE_ENCAP_NONCE_GET
                                        Dim nc As Byte() = Nonces.MakeInternalNonce(SrcId)
                                        Global_Utils.fDEBUG_ZW("Sent EN: " & DisplayAsBytes(nc))

                                        Global_Utils.WriteZWSecureLog("----ProcessIncomingSecure: Sent External Nonce of " & DisplayAsBytes(nc))

                                        Dim frm As Byte() = Zensys.ZWave.FrameGenerator.Zw_SecurityNonceReportFrame(nc)

                                        ' The transmit status of the raw report is passed to the
                                        ' nonce manager, which decides from it whether the nonce
                                        ' just issued stands.
                                        Nonces.NonceCompleted(Global_Vars.gZwave.SendRawBytesLocal_ZW(SrcId, frm))

                                    ' Bytes 2 onward of the report fill the 8-byte nonce. A report
                                    ' with more than 8 nonce bytes throws on u_nc and is dropped
                                    ' by the outer Catch.
                                    Case ZW_Constants.ZW_CLASS_SECURITY.SECURITY_NONCE_REPORT
                                        Dim u_nc(7) As Byte
                                        Dim x1 As Integer

                                        For x1 = 2 To commandData.Length - 1
                                            u_nc(x1 - 2) = commandData(x1)
                                        Next

                                        ' Registering the node's nonce lets a later
                                        ' ZW_SendDataSecure find it through GetExternalNonce and
                                        ' skip its own nonce request.
                                        Nonces.RegisterExternalNonce(SrcId, u_nc)

                                        Global_Utils.fDEBUG_ZW("Received EN: " & DisplayAsBytes(u_nc))

                                        Global_Utils.WriteZWSecureLog("----ProcessIncomingSecure: Received External Nonce of " & DisplayAsBytes(u_nc))

                                        ' Take care of any enqueued - but blocked send request.

                                        If secureQueue.Count > 0 Then
                                            ' A received nonce releases one waiting frame at once
                                            ' instead of leaving it for the next queue tick.
                                            Dim frame As SecureQueue = secureQueue.Dequeue

                                            ZW_SendDataSecure(frame.nodeId, frame.data, frame.dataLength, frame.requestNonce, frame.transmitAttempt, frame.secondFrame, frame.ZWInterface)

                                            ' Restores the network-derived keys after the send,
                                            ' and the method exits so nothing below runs for this
                                            ' report.
                                            LoadKeys()

                                            Exit Sub

                                        End If

                                End Select


                                ' Decoding applies to both encapsulation commands, so a message
                                ' carrying a nonce request is both answered above and decrypted
                                ' here.
                                Select Case b
                                    Case ZW_Constants.ZW_CLASS_SECURITY.SECURITY_MESSAGE_ENCAP_NONCE_GET, ZW_Constants.ZW_CLASS_SECURITY.SECURITY_MESSAGE_ENCAP
                                        ' This is for the Obfiscated data.

                                        If DataLen < 19 Then ' Complete Data Size
                                            ' incomplete data!
                                            Global_Utils.fDEBUG_ZW("Invalid Security Encapsulated data received")
                                            Global_Utils.WriteZWSecureLog("----ProcessIncomingSecure, SECURITY MESSAGE ENCAP: Incomplete packet - length too short.")
                                            ' 19 bytes is the fixed overhead: class and command
                                            ' (2), sender nonce (8), receiver nonce id (1) and tag
                                            ' (8). A 19-byte frame holds an empty payload; at
                                            ' least 20 bytes are needed for the first byte read
                                            ' after decryption.
                                            Exit Sub
                                        End If

                                        ' The AUTHTAG IV is from the INITIALIZATION_VECTOR portion of the packet
                                        For cmd = 2 To 9
                                            ' Bytes 2 to 9 hold the sender's nonce and are copied
                                            ' into the first half of AuthData.IV. That IV feeds
                                            ' both MAC verification and OFB decryption, so it must
                                            ' be set before either.
                                            AuthData.IV(cmd - 2) = commandData(cmd)
                                        Next

                                        ' Record the INITIALIZATION_VECTOR
                                        Global_Utils.fDEBUG_ZW("Received Message IN:" & DisplayAsBytes(AuthData.IV))

                                        ' Test our Initialization Vector
                                        ' Check if our nonce is In our Vector List
                                        If Not Nonces.GetInternalNonce(commandData(DataLen - 9)) Then

                                            ' Reached when the receiver-nonce id at index DataLen
                                            ' - 9 does not match a nonce this side issued. For a
                                            ' 22-byte command that is index 13, just before the 8
                                            ' tag bytes.
                                            Global_Utils.fDEBUG_ZW("Invalid Security Encapsulated data received, Nonce not found - fake or expired RI")
                                            Global_Utils.WriteZWSecureLog("----ProcessIncomingSecure, SECURITY MESSAGE ENCAP: Invalid Nonce - Fake or Expired")
                                            Exit Sub
                                        End If
                                        Global_Utils.fDEBUG_ZW("Verify AuthTag IV:" & DisplayAsBytes(AuthData.IV))

                                        Global_Utils.WriteZWSecureLog("----ProcessIncomingSecure, SECURITY MESSAGE ENCAP: AuthTag IV=" & DisplayAsBytes(AuthData.IV))

                                        ' Our External Source Id, this is the MAC source.
                                        AuthData.SenderNodeId = SrcId
                                        ' The MAC header binds sender and receiver, so the source
                                        ' node and the local interface node id must be set before
                                        ' VerifyAuthTag.
                                        AuthData.ReceiverNodeId = CType(ZWInterface.NodeID, Byte)

                                        ' Rebuild our Authtag
                                        ' This only uses the payload, therefore packet length - 20 bytes (9-DestinationHomeID, beaminfo,node,length, last 9 bytes Not counted 22-20=2, starts at 0 and is inclusive therefore add 1)
                                        AuthData.PayloadLength = DataLen - 19
                                        ' Example: DataLen 22 gives PayloadLength 3. VerifyAuthTag
                                        ' takes ciphertext bytes 10 to 12 and compares the tag at
                                        ' 14 to 21 with a CBC-MAC over the header and those 3
                                        ' bytes.
                                        If Not VerifyAuthTag(commandData) Then
                                            Global_Utils.fDEBUG_ZW("Invalid Security Encapsulated frame received, Authentication Tag is not Valid")
                                            Global_Utils.WriteZWSecureLog("----ProcessIncomingSecure, SECURITY MESSAGE ENCAP: Authentication Tag NOT VERIFIED!!!")
                                            Exit Sub    ' We have Invalid Data, Drop this Packet (FALSE)
                                        End If

                                        ' The array length is commandData.Length - 19, the same
                                        ' payload span used by the tag check. For 22 bytes it
                                        ' copies indices 10 to 12.
                                        Dim cmdBytes As Byte() = New Byte(commandData.Length - 20) {}
                                        For cmd = 10 To (cmdBytes.Length + 9)
                                            cmdBytes(cmd - 10) = commandData(cmd)
                                        Next

                                        ' The first decrypted byte is a sequencing byte. 0 means a
                                        ' single frame; bit &H10 marks the first half of a split
                                        ' message and bit &H20 the second, with the counter in the
                                        ' low nibble.
                                        Dim decryptData As Byte() = DecryptPayload(cmdBytes)

                                        If decryptData(0) Then
                                            ' Wait... this command is sequenced, are we handling it correctly?
                                            If decryptData(0) And &H20 Then
                                                ' IF this is the Secondary, lets sequence correct.
                                                If securitySequence = (decryptData(0) And &HF) Then
                                                    ' if we are the expected second frame...
                                                    Dim seq As Byte() = New Byte(securitySequenceList(securitySequence).Length + decryptData.Length - 2) {}
                                                    ' The leading sequencing byte is dropped before
                                                    ' joining. Example: a stored first part of 21 bytes
                                                    ' and a second frame of 5 decrypted bytes give a
                                                    ' 25-byte result.
                                                    Dim decryptData2 As Byte() = New Byte(decryptData.Length - 2) {}
                                                    For cmd = 1 To (decryptData.Length - 1)
                                                        decryptData2(cmd - 1) = decryptData(cmd)
                                                    Next

                                                    ' The stored part goes first, then the rest of this
                                                    ' frame. The entry stays in securitySequenceList and
                                                    ' is overwritten the next time a first part with the
                                                    ' same counter arrives.
                                                    securitySequenceList(securitySequence).CopyTo(seq, 0)
                                                    decryptData2.CopyTo(seq, securitySequenceList(securitySequence).Length)

                                                    decryptData = seq
                                                    Global_Utils.fDEBUG_ZW("Received complete sequenced frame. ID: " & securitySequence)

                                                Else
                                                    ' Sequence = 0, Logic = 0, Set = 1 for sequence in decryptdata(0)
                                                    Global_Utils.fDEBUG_ZW("Received sequenced frame, out of sequence. Current is: " & securitySequence & "Frame claims: " & CType(decryptData(0) And &HF, Byte).ToString)
                                                    ' A second part whose counter does not match the
                                                    ' last stored first part is dropped, and the stored
                                                    ' part is kept.
                                                    Exit Sub

                                                End If

                                            ElseIf decryptData(0) And &H10 Then
                                                ' IF this is the first frame in a sequence - lets save and exit.
                                                securitySequence = decryptData(0) And &HF
                                                ' Only the most recent counter is remembered in
                                                ' securitySequence. A new first part replaces the
                                                ' expected counter even if an older pair was never
                                                ' completed.
                                                Dim decryptData2 As Byte() = New Byte(decryptData.Length - 2) {}
                                                For cmd = 1 To (decryptData.Length - 1)
                                                    decryptData2(cmd - 1) = decryptData(cmd)
                                                Next


                                                securitySequenceList(securitySequence) = decryptData2
                                                Global_Utils.fDEBUG_ZW("Received sequenced frame, part 1. Waiting for part 2. (" & securitySequence & ")")
                                                Exit Sub

                                            End If


                                        Else
                                            ' Single frame: strips the zero sequencing byte so the
                                            ' plaintext starts with the command class.
                                            Dim decryptData2 As Byte() = New Byte(decryptData.Length - 2) {}
                                            For cmd = 1 To (decryptData.Length - 1)
                                                decryptData2(cmd - 1) = decryptData(cmd)
                                            Next

                                            decryptData = decryptData2

                                        End If

                                        ' At least a class and a command byte are needed to
                                        ' rebuild a frame. A shorter result is logged and dropped.
                                        If decryptData.Length < 2 Then
                                            Global_Utils.WriteZWSecureLog("----ProcessIncomingSecure, SECURITY MESSAGE ENCAP: ERROR - decrypted data is too short.")
                                            If decryptData.Length > 0 Then
                                                Global_Utils.fDEBUG_ZW("Decrypted payload received is TOO SHORT: " & ZwaveAPI.Debug_Frame(decryptData))
                                            Else
                                                Global_Utils.fDEBUG_ZW("Decrypted payload received is TOO SHORT: (EMPTY)")
                                            End If

                                        Else

                                            ' Rebuilds a frame in the same layout as AppFrame,
                                            ' with header and source from the outer frame and the
                                            ' plaintext length at byte 2, so it can go through the
                                            ' same handlers.
                                            Dim newAppFrame(3 + (decryptData.Length - 1)) As Byte
                                            newAppFrame(0) = Header
                                            newAppFrame(1) = SrcId
                                            newAppFrame(2) = CType(decryptData.Length, Byte)
                                            newAppFrame(3) = decryptData(0)
                                            newAppFrame(4) = decryptData(1)
                                            ' Copies plaintext bytes 2 onward into frame positions
                                            ' 5 onward; bytes 0 and 1 were placed just above.
                                            For cmd = 5 To (3 + decryptData.Length - 1)
                                                newAppFrame(cmd) = decryptData(cmd - 3)
                                            Next

                                            ' A decrypted security command, such as key set,
                                            ' scheme inherit or a nested encapsulation, is handled
                                            ' by calling this method again with isSecure = True.
                                            If newAppFrame(3) = Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SECURITY Then
                                                ' We possibly have a Multi-Command inside.
                                                Global_Utils.WriteZWSecureLog("----ProcessIncomingSecure, SECURITY MESSAGE ENCAP: Recursively calling ProcessIncomingSecure")
                                                ProcessIncomingSecure(newAppFrame, True)

                                            Else

                                                Global_Utils.fDEBUG_ZW("################################")
                                                Dim nePayload As Zensys.ZWave.CommandClasses.Types
                                                Try
                                                    nePayload = CType(newAppFrame(3), Zensys.ZWave.CommandClasses.Types)
                                                Catch ex As Exception
                                                    ' The conversion result is only used in the log
                                                    ' line, so a failure falls back to the mark value
                                                    ' for display.
                                                    nePayload = Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_MARK
                                                End Try
                                                Global_Utils.fDEBUG_ZW("   DECRYPTED SECURITY PAYLOAD Class=" & nePayload.ToString & ", Passing it back to the ApplicationCommandHandler.")
                                                Global_Utils.fDEBUG_ZW("################################")

                                                Global_Utils.WriteZWSecureLog("----ProcessIncomingSecure, SECURITY MESSAGE ENCAP: Passing the decrypted payload to the ApplicationCommandHandler")
                                                ' Non-security plaintext goes to the command handler
                                                ' as if it had arrived unencrypted.
                                                Global_Vars.gZwave.zwave1.ApplicationCommandHandler_Stuffer(newAppFrame)

                                            End If


                                        End If
                                End Select
                            Case Else

                        End Select

                    Catch ex As Exception
                        ' Any exception in the dispatch, such as an index past the end of a short
                        ' command, is logged here and the frame is dropped.
                        Global_Utils.fDEBUG_ZW("Invalid data received in SecurityAPI(" & Erl().ToString & "): " & ex.Message)
                        Global_Utils.WriteZWSecureLog("----ProcessIncomingSecure, EXCEPTION: (" & Erl().ToString & "): " & ex.Message)
                    End Try
                Else
                    Global_Utils.fDEBUG_ZW("ERROR: SecurityAPI/ProcessIncoming received a short frame.")
                End If
            End If

        End Sub

        ''' <summary>
        ''' Clears the pending nonce request. ZW_SendDataSecure refuses to start a new nonce request
        ''' while NonceRequestNodeId holds a node, so this unblocks later sends.
        ''' </summary>
        Public Sub ZW_SendDataSecureAbort()
            ' Abort the ZW_SendDataSecure process and return to normal state
            Nonces.NonceRequestNodeId = ZWaveNonces.ILLEGAL_NODE_ID

        End Sub

#End Region

#Region "Private Functions - Security"
        ''' <summary>
        ''' Returns fixed lists of command class bytes through the ByRef arguments. The 43 supported
        ''' entries, the mark &amp;HEF and the 10 controlled entries give a return value of 43 + 1 +
        ''' 10 = 54.
        ''' </summary>
        Private Function SupportedCommandClasses(ByRef Supported() As Byte, ByRef Controlled() As Byte, ByRef Mark As Byte) As Byte
            Dim SupportedCmds As List(Of Byte) = New List(Of Byte)
            Dim ControlledCmds As List(Of Byte) = New List(Of Byte)

            SupportedCmds.Add(32)
            SupportedCmds.Add(113)
            SupportedCmds.Add(133)
            SupportedCmds.Add(80)
            SupportedCmds.Add(128)
            SupportedCmds.Add(112)
            SupportedCmds.Add(33)
            SupportedCmds.Add(98)
            SupportedCmds.Add(130)
            SupportedCmds.Add(135)
            SupportedCmds.Add(118)
            SupportedCmds.Add(145)
            SupportedCmds.Add(114)
            SupportedCmds.Add(50)
            SupportedCmds.Add(53)
            SupportedCmds.Add(81)
            SupportedCmds.Add(96)
            SupportedCmds.Add(0)
            SupportedCmds.Add(119)
            SupportedCmds.Add(117)
            SupportedCmds.Add(43)
            SupportedCmds.Add(44)
            SupportedCmds.Add(45)
            SupportedCmds.Add(146)
            SupportedCmds.Add(152)
            SupportedCmds.Add(156)
            SupportedCmds.Add(48)
            SupportedCmds.Add(49)
            SupportedCmds.Add(148)
            SupportedCmds.Add(39)
            SupportedCmds.Add(37)
            SupportedCmds.Add(38)
            SupportedCmds.Add(40)
            SupportedCmds.Add(41)
            SupportedCmds.Add(68)
            SupportedCmds.Add(69)
            SupportedCmds.Add(56)
            SupportedCmds.Add(64)
            SupportedCmds.Add(66)
            SupportedCmds.Add(71)
            SupportedCmds.Add(67)
            SupportedCmds.Add(134)
            SupportedCmds.Add(132)

            ' Each call builds new arrays, so callers may keep or change them without affecting
            ' later calls.
            Supported = SupportedCmds.ToArray

            Mark = &HEF

            ControlledCmds.Add(32)
            ControlledCmds.Add(39)
            ControlledCmds.Add(37)
            ControlledCmds.Add(38)
            ControlledCmds.Add(133)
            ControlledCmds.Add(33)
            ControlledCmds.Add(130)
            ControlledCmds.Add(0)
            ControlledCmds.Add(43)
            ControlledCmds.Add(152)

            Controlled = ControlledCmds.ToArray

            ' The +1 counts the mark byte placed between the two lists in the report frame.
            Return CType((Supported.Length + 1 + Controlled.Length), Byte)
        End Function


#Region "Private SecurityAPI Variables"
        ''' <summary>
        ''' Source nodes that have already sent a SECURITY_SCHEME_REPORT; it controls whether a
        ''' report starts the key exchange or is only logged.
        ''' </summary>
        Private m_secureNodelist As List(Of Byte) = New List(Of Byte)

        ''' <summary>
        ''' Contains the encryption engine for the Security API
        ''' </summary>
        ''' <remarks></remarks>
        Private Shared AESEngine As ZWaveAES

        ''' <summary>
        ''' Counter for split outgoing messages, cycling 1 to 15 and then 0. Its low nibble goes
        ''' into the sequencing byte of both halves.
        ''' </summary>
        Private sequenceCounter As Integer = 0
        ''' <summary>
        ''' Shared by all instances. Filled by callers through SecureSendQueue and drained one frame
        ''' at a time by the timer and by incoming nonce reports.
        ''' </summary>
        Private Shared secureQueue As Queue(Of SecureQueue) = New Queue(Of SecureQueue)
        Private queue_Timer As Windows.Forms.Timer
        ''' <summary>
        ''' Stores the first half of a split incoming message under its 4-bit counter until the
        ''' matching second half arrives.
        ''' </summary>
        Private securitySequenceList As Dictionary(Of Byte, Byte()) = New Dictionary(Of Byte, Byte())
        Private securitySequence As Byte = 0

        ''' <summary>
        ''' Increments before returning, so starting from 0 the first call gives 1. From 15 it wraps
        ''' to 0.
        ''' </summary>
        Private Function GetSequenceCounter() As Integer
            If sequenceCounter < 15 Then sequenceCounter += 1 Else sequenceCounter = 0
            Return sequenceCounter
        End Function
#End Region

#Region "Public Security API Methods"

        ''' <summary>
        ''' Maps a header type to a fixed header byte. 129 and 193 are the same second bytes that
        ''' the two encapsulation builders write.
        ''' </summary>
        Public Function Get_Security_Header(ByVal Type As SecurityHeaderType) As Byte

            Dim ReturnVal As Byte = 0

            Select Case Type
                Case SecurityHeaderType.Message
                    Return 129 ' &H81

                Case SecurityHeaderType.Message_with_NReq
                    Return 193 '&HC1

                Case SecurityHeaderType.Nonce
                    Return 128 '&H80

                Case SecurityHeaderType.Nonce_Request
                    Return 64 '&H40

            End Select

            ' Reached only for a value outside the four members, giving 0.
            Return ReturnVal

        End Function

        ''' <summary>
        ''' Sends data encrypted to nodeId. It first makes sure an external nonce is known,
        ''' requesting one and reading the reply synchronously if not. Data of 21 bytes or more is
        ''' split into two sequenced frames, the second sent by a recursive call. The status of the
        ''' last raw send is returned, and any exception becomes CompleteFail.
        ''' </summary>
        Public Function ZW_SendDataSecure(ByVal nodeId As Byte, ByVal data() As Byte, ByVal dataLength As Byte, ByVal requestNonce As Boolean,
                                                          ByVal transmitAttempt As Integer, ByVal secondFrame As Boolean, ByRef ZWInterface As ZwaveAPI) As Communication.TXStatus
            ' Used to send a command to a node in a secure manner

            ' This function should return TRUE if it was successfully resolved.
            ' Note: This check is non-blocking!

            Try
                Global_Utils.WriteZWSecureLog("ZW_SendDataSecure: START")

                ' The limit checks the dataLength argument, while the split decision below uses
                ' data.Length, so the two must agree for the limit to hold.
                If dataLength > 30 Then

                    Return Communication.TXStatus.CompleteFail

                End If

                If ZWInterface Is Nothing Then
                    Return Communication.TXStatus.CompleteFail
                End If

                Global_Utils.fDEBUG_ZW_THREAD("ZW_SendDataSecure called from thread " & Threading.Thread.CurrentThread.Name & " = " & Threading.Thread.CurrentThread.ManagedThreadId.ToString)

                Global_Utils.WriteZWSecureLog("ZW_SendDataSecure: Node=" & nodeId.ToString & ", datalen=" & dataLength.ToString & ", reqNonce=" & requestNonce.ToString & ", att=" & transmitAttempt.ToString & ", IFaceNode=" & ZWInterface.NodeID.ToString & ", DATA=" & DisplayAsBytes(data))

                ' Steps:
                ' STEP 0: Check if the nonce exists
                ' STEP 1: Ask for NONCE (If the nonce is unknown, or if requestNonce = TRUE)
                ' STEP 2: When Nonce is returned, encrypt the payload, and send the data...

                ' STEP 0: Check if the nonce exists
                Dim NK As Byte = Nonces.GetExternalNonce(nodeId)

                ' An index of 0 means no external nonce is registered for this node, which starts
                ' the request path.
                Global_Utils.WriteZWSecureLog("ZW_SendDataSecure: Receiver's Nonce Index=" & NK.ToString)

                ' STEP 1: Ask for nonce
                Dim rv As Communication.TXStatus
                Dim frame() As Byte, nonce() As Byte, frame2() As Byte, frame3() As Byte
                ' Only one nonce request may be outstanding at a time across all nodes, since
                ' NonceRequestNodeId is a single value.
                If NK = 0 Then
                    ' Request our External Nonce
                    If Nonces.NonceRequestNodeId <> ZWaveNonces.ILLEGAL_NODE_ID Then
                        ' Already awaiting a nonce for this, nothing to do here at this time
                        Return Communication.TXStatus.CompleteFail

                    End If
                    ' transmitAttempt is checked but not incremented here, so it only limits calls
                    ' that pass a count above 2.
                    If transmitAttempt > 2 Then
                        Global_Utils.fDEBUG_ZW("SendDataSecure Exceeded maximum transmit attempts (3)")
                        Return Communication.TXStatus.CompleteFail
                    End If

                    ' The pending request records the data and the node, with the length increased
                    ' by one for the sequencing byte that will be added.
                    Nonces.NonceRequestData = data
                    Nonces.NonceRequestLength = dataLength + 1
                    Nonces.NonceRequestNodeId = nodeId
                    Nonces.NonceRequestLifeLeft = ZWaveNonces.NONCE_REQUEST_TIMEOUT

                    ' The report buffer is cleared before the request is sent, so
                    ' GetSecureReportBuf can only return a reply to this request.
                    ZwaveAPI.ClearSecureReportBuf()

                    ' We do not have an Nonce Id, this is the first time to communicate with this client
                    frame = Zensys.ZWave.FrameGenerator.Zw_SecurityNonceGetFrame()

                    Global_Utils.WriteZWSecureLog("ZW_SendDataSecure: Requesting Nonce")

                    Global_Utils.fDEBUG_ZW("FIRST ATTEMPT: Requesting Nonce from node " & nodeId.ToString)

                    ' The nonce get goes out raw, not encrypted. Its status is given to the nonce
                    ' manager before checking for a hard failure.
                    rv = Global_Vars.gZwave.SendRawBytesLocal_ZW(nodeId, frame)
                    Nonces.NonceRequestCompleted(rv)

                    If rv = Communication.TXStatus.CompleteFail Then
                        Return Communication.TXStatus.CompleteFail
                    End If

                    ' Consume Nonce Report
                    Global_Utils.fDEBUG_ZW_THREAD("CALLING 1 GetSecureReportBuf from " & Threading.Thread.CurrentThread.Name & " = " & Threading.Thread.CurrentThread.ManagedThreadId.ToString)
                    Global_Utils.fDEBUG_ZW("Calling GetSecureReportBuf from ZW_SendDataSecure to fetch requested NONCE for node " & nodeId.ToString)
                    ' Waits for a report from this node whose first byte is 152, the class byte
                    ' the encapsulation builders also write. Nothing returned means no reply.
                    frame3 = ZwaveAPI.GetSecureReportBuf(nodeId, 152, False)

                    If frame3 Is Nothing Then
                        Global_Utils.WriteZWSecureLog("ZW_SendDataSecure: Requesting Nonce - Response NOT Received")
                        Return Communication.TXStatus.CompleteFail

                    ElseIf frame3.Length < 10 Then
                        ' A reply shorter than 10 bytes cannot hold class, command and an 8-byte
                        ' nonce, so the request is sent once more before giving up.
                        Global_Utils.fDEBUG_ZW("SECOND ATTEMPT: Requesting Nonce from node " & nodeId.ToString)

                        ' We do not have an Nonce Id, this is the first time to communicate with this client
                        frame = Zensys.ZWave.FrameGenerator.Zw_SecurityNonceGetFrame()
                        Global_Utils.WriteZWSecureLog("ZW_SendDataSecure: Requesting Nonce (2)")
                        rv = Global_Vars.gZwave.SendRawBytesLocal_ZW(nodeId, frame)
                        Nonces.NonceRequestCompleted(rv)

                        ' Consume Nonce Report
                        Global_Utils.fDEBUG_ZW_THREAD("CALLING 2 GetSecureReportBuf from " & Threading.Thread.CurrentThread.Name & " = " & Threading.Thread.CurrentThread.ManagedThreadId.ToString)
                        Global_Utils.fDEBUG_ZW("Calling GetSecureReportBuf SECOND ATTEMPT from ZW_SendDataSecure to fetch requested NONCE for node " & nodeId.ToString)
                        frame3 = ZwaveAPI.GetSecureReportBuf(nodeId, 152, False)
                        If frame3 Is Nothing Then
                            Global_Utils.WriteZWSecureLog("ZW_SendDataSecure: Requesting Nonce (2) - Response NOT Received")
                            Global_Utils.fDEBUG_ZW("ZW_SendDataSecure: Requesting Nonce (2) - Response NOT Received")
                            Return Communication.TXStatus.CompleteFail
                        ElseIf frame3.Length < 10 Then
                            Global_Utils.fDEBUG_ZW("ZW_SendDataSecure failed to get a valid Nonce reply after 2 attempts.")
                            Global_Utils.WriteZWSecureLog("ZW_SendDataSecure: Requested Nonce not received after 2 attempts.")
                            Return Communication.TXStatus.CompleteFail
                        End If

                    End If


                    ' STEP 2: Copy our nonce to our local byte array.
                    nonce = New Byte(7) {}
                    ' Bytes 2 to 9 of the report are the node's 8-byte nonce, in the same place
                    ' ProcessIncomingSecure reads for a nonce report.
                    nonce(0) = frame3(2)
                    nonce(1) = frame3(3)
                    nonce(2) = frame3(4)
                    nonce(3) = frame3(5)
                    nonce(4) = frame3(6)
                    nonce(5) = frame3(7)
                    nonce(6) = frame3(8)
                    nonce(7) = frame3(9)

                    ' After registering, GetExternalNonce is read again to get the index written
                    ' into the frame as the receiver's nonce id.
                    Nonces.RegisterExternalNonce(nodeId, nonce)
                    Global_Utils.WriteZWSecureLog("ZW_SendDataSecure: Registered External Nonce for node " & nodeId.ToString & " of " & DisplayAsBytes(nonce))
                    NK = Nonces.GetExternalNonce(nodeId)
                End If

                ' Generate our Sender's Nonce
                Dim senderNonce As Byte() = Nonces.MakeInternalNonce(nodeId)
                ' The sender nonce is written into the frame as the IV. The receiving node checks
                ' the receiver-nonce id against what it issued.
                Global_Utils.WriteZWSecureLog("ZW_SendDataSecure: Sender's Nonce=" & DisplayAsBytes(senderNonce))

                ' STEP 1: Generate our header and Message
                Dim header() As Byte = New Byte(0) {}
                Dim encrypted As Byte()

                ' From 21 bytes up the message is split. The first frame carries a &H10 sequencing
                ' byte and data bytes 0 to 20; the rest goes in a second frame sent after the
                ' first succeeds.
                If data.Length >= 21 Then
                    ' 21 has a MARK

                    If data.Length > 42 Then
                        ' Data over 42 bytes is logged but still processed. The second part would
                        ' then be longer than 21 bytes.
                        Global_Utils.WriteMon("Error", "Z-Wave secure message was too large to transmit and failed.", "")
                        Global_Utils.fDEBUG_ZW("ZW_SendDataSecure attempted to transmit too large of a frame at " & data.Length.ToString & " bytes.")
                    End If

                    ' First Data Set containing a CMD_CLASS
                    Dim newData(21) As Byte
                    ' Example: with the counter at 3, GetSequenceCounter returns 4, so this byte
                    ' is &H14 and the second part's byte is &H24.
                    newData(0) = CType(&H10 + GetSequenceCounter(), Byte)

                    For cmd As Integer = 1 To 21
                        newData(cmd) = data(cmd - 1)
                    Next

                    ' The first frame's plaintext is always 22 bytes, and dataLength is set to
                    ' match so the MAC header length agrees.
                    encrypted = EncryptPayload(newData, CType(newData.Length, Byte))

                    dataLength = CType(newData.Length, Byte)

                    ' Prep for the second command

                    ReDim header(data.Length - 21)
                    ' Uses sequenceCounter directly, without another GetSequenceCounter call, so
                    ' both halves carry the same low nibble. That is what the receiver compares.
                    header(0) = CType(&H20 + sequenceCounter, Byte)

                    ' header has data.Length - 20 bytes. For 25 bytes of data, it holds &H2x and
                    ' then data bytes 21 to 24.
                    For cmd As Integer = 21 To (data.Length - 1)
                        header(cmd - 21 + 1) = data(cmd)
                    Next

                Else
                    Dim secondFrameData() As Byte
                    ' For a single frame a zero sequencing byte is put in front of the data. The
                    ' recursive call for a second part passes secondFrame = True, because its
                    ' first byte is already the &H2x sequencing byte.
                    If Not secondFrame Then

                        ' Make current frame data - Second Frame Sequence
                        secondFrameData = New Byte(data.Length) {}
                        ' Our first byte is NULL, since we rely on nonce
                        secondFrameData(0) = 0
                        ' Sequence is set to false by default
                        data.CopyTo(secondFrameData, 1)
                        encrypted = EncryptPayload(secondFrameData, CType(dataLength + 1, Byte))

                        ' The MAC length must count the added sequencing byte, so dataLength grows
                        ' by one to match the encrypted array.
                        dataLength = CType(dataLength + 1, Byte)  ' Add One Byte to Data Length (byte)
                    Else
                        'frame 2 in sequence - don't mess with it or add anything.
                        encrypted = EncryptPayload(data, dataLength)

                    End If

                End If

                ' The header byte is part of the MAC input, so it must be set in AuthData before
                ' MakeAuthTag.
                If requestNonce Then
                    AuthData.SH = Get_Security_Header(SecurityHeaderType.Message_with_NReq)
                Else
                    AuthData.SH = Get_Security_Header(SecurityHeaderType.Message)
                End If
                ' The sender is the local interface node and the receiver is nodeId, the reverse
                ' of the incoming check. The same shared AuthData is later reused by incoming
                ' frames.
                AuthData.SenderNodeId = CType(ZWInterface.NodeID, Byte)
                AuthData.ReceiverNodeId = nodeId
                AuthData.PayloadLength = dataLength
                Global_Utils.WriteZWSecureLog("ZW_SendDataSecure: Sender=" & ZWInterface.NodeID & ", Receiver=" & nodeId.ToString & ", Length=" & dataLength.ToString)

                ' The tag covers the encrypted bytes, not the plaintext, matching VerifyAuthTag,
                ' which runs on the received ciphertext.
                Dim MAC As Byte() = Me.MakeAuthTag(encrypted)
                Global_Utils.WriteZWSecureLog("ZW_SendDataSecure: Authentication Tag=" & DisplayAsBytes(MAC))

                '
                ' This is where we setup our encapsulation frame
                ' To send the right version of our packet depending on our Nonce request
                '
                If requestNonce Then
                    ' OK, lets call the NonceGet version instead!
                    frame2 = ZW_SecurityEncapsulationMessageNonceGetFrame(senderNonce, encrypted, NK, MAC)
                Else
                    ' Layout: class, header, 8-byte sender nonce, ciphertext, receiver nonce id
                    ' and 8-byte tag, 19 bytes plus the payload.
                    frame2 = ZW_SecurityEncapsulationMessageFrame(senderNonce, encrypted, NK, MAC)
                End If

                ' Load our keys if they've changed
                LoadKeys()

                ' Encryption is finished by this point, so the switch back to network-derived keys
                ' on the line above and the clearing of the exchange node only affect later
                ' frames.
                temporaryExchangeNodeId = 0
                Global_Utils.fDEBUG_ZW("ZW_SendDataSecure: NONCE REQUESTED AND RECEIVED - SENDING ENCRYPTED PAYLOAD to Node " & nodeId.ToString)
                ' The frame is sent through the global Z-Wave object, not through ZWInterface. The
                ' interface only supplies the sender node id.
                rv = Global_Vars.gZwave.SendRawBytesLocal_ZW(nodeId, frame2)
                Global_Utils.WriteZWSecureLog("ZW_SendDataSecure: Result=" & rv.ToString & " for sending " & DisplayAsBytes(frame2))
                If data.Length >= 21 AndAlso rv <> Communication.TXStatus.CompleteFail Then
                    ' The second part is sent with the same nonce request flag and a fresh attempt
                    ' count, and its status replaces rv.
                    rv = ZW_SendDataSecure(nodeId, header, CType(header.Length, Byte), requestNonce, 0, True, ZWInterface)
                End If
                Return rv

            Catch ex As Exception
                Global_Utils.WriteMon("Z-Wave Error", "Exception while sending secure Z-Wave message (" & Erl().ToString & "): " & ex.Message, "")
                Global_Utils.fDEBUG_ZW("Exception while sending secure Z-Wave message (" & Erl().ToString & "): " & ex.Message)
                Global_Utils.WriteZWSecureLog("ZW_SendDataSecure: EXCEPTION: (" & Erl().ToString & "): " & ex.Message)
                Return Communication.TXStatus.CompleteFail

            End Try

        End Function

        ''' <summary>
        ''' Builds an encapsulated message frame with header byte 129. For an 8-byte IV, n payload
        ''' bytes and an 8-byte MAC the array holds 19 + n bytes; for n = 3 that is 22.
        ''' </summary>
        Public Shared Function ZW_SecurityEncapsulationMessageFrame(ByVal IV() As Byte, ByVal encryptedPayload() As Byte, ByVal receiversNonceId As Byte, ByVal MAC() As Byte) As Byte()
            ' Takes a byte array of data for the command. It must be at least 2 bytes in length and
            Dim ret As Byte()
            Dim idx As Integer = 0
            If Not encryptedPayload Is Nothing Then
                ' The upper bound 2 + IV + n + 1 + MAC - 1 gives exactly the class, header, IV,
                ' payload, nonce id and MAC bytes written below.
                ReDim ret(((2 + IV.Length) + encryptedPayload.Length + 1 + (MAC.Length - 1)))
            Else
                ReDim ret(((IV.Length) + 1 + (MAC.Length - 1)))
            End If

            ' &H98 = 152
            ret(idx) = 152
            idx = idx + 1
            ' Only the second byte differs from the nonce-get builder, which writes 193 instead.
            ret(idx) = 129
            idx = idx + 1

            ' Add our array of Initialization Vector
            For i As Integer = 0 To (IV.Length - 1)
                ret(idx) = IV(i)
                idx = idx + 1
            Next

            ' Add our array of Encrypted Payload
            For i As Integer = 0 To (encryptedPayload.Length - 1)
                ret(idx) = encryptedPayload(i)
                idx = idx + 1
            Next

            ' Adding our _recivers_ nonce id after the encrypted payload
            ret(idx) = receiversNonceId
            idx = idx + 1

            ' The MAC goes last, so a receiver reads it from the final 8 bytes.
            For i As Integer = 0 To (MAC.Length - 1)

                ret(idx) = MAC(i)
                idx = idx + 1

            Next



            Return ret

        End Function

        ''' <summary>
        ''' Same layout as ZW_SecurityEncapsulationMessageFrame, with header byte 193;
        ''' ZW_SendDataSecure uses it when requestNonce is True.
        ''' </summary>
        Public Shared Function ZW_SecurityEncapsulationMessageNonceGetFrame(ByVal IV() As Byte, ByVal encryptedPayload() As Byte, ByVal receiversNonceId As Byte, ByVal MAC() As Byte) As Byte()
            ' Takes a byte array of data for the command. It must be at least 2 bytes in length and
            Dim ret As Byte()
            Dim idx As Integer = 0
            If Not encryptedPayload Is Nothing Then
                ReDim ret(((2 + IV.Length) + encryptedPayload.Length + 1 + (MAC.Length - 1)))
            Else
                ReDim ret(((IV.Length) + 1 + (MAC.Length - 1)))
            End If

            ' &H98 = 152
            ret(idx) = 152
            idx = idx + 1
            ' 193 is the value Get_Security_Header gives for Message_with_NReq.
            ret(idx) = 193
            idx = idx + 1

            ' Add our array of Initialization Vector
            For i As Integer = 0 To (IV.Length - 1)

                ret(idx) = IV(i)
                idx = idx + 1

            Next

            ' Add our array of Encrypted Payload
            For i As Integer = 0 To (encryptedPayload.Length - 1)

                ret(idx) = encryptedPayload(i)
                idx = idx + 1

            Next

            ' Adding our _recivers_ nonce id after the encrypted payload
            ret(idx) = receiversNonceId
            idx = idx + 1

            For i As Integer = 0 To (MAC.Length - 1)

                ret(idx) = MAC(i)
                idx = idx + 1

            Next

            Return ret

        End Function

        ''' <summary>
        ''' Truncates to length when length is shorter than the source, then runs AES-OFB with
        ''' encKey and the shared AuthData.IV. The encKey and IV present at call time decide the
        ''' ciphertext.
        ''' </summary>
        Public Function EncryptPayload(ByVal source() As Byte, ByVal length As Byte) As Byte()

            ' Example: a 22-byte source with length 20 gives a new 20-byte copy; with length 22 or
            ' more the caller's own array is passed to AES_OFB.
            If (length < source.Length) Then

                Dim ret As Byte() = New Byte(length - 1) {}
                Dim i As Integer = 0
                While i <> length
                    ret(i) = source(i)
                    i += 1
                End While
                source = ret

            End If

            ' The returned reference is the array passed to AES_OFB, so the result is whatever
            ' AES_OFB leaves in that array.
            AESEngine.AES_OFB(encKey, AuthData.IV, source, False)

            Return source

        End Function

        ''' <summary>
        ''' OFB applies the same keystream in both directions, so decryption is the same AES_OFB
        ''' call as encryption. It depends on encKey and AuthData.IV matching those used by the
        ''' sender.
        ''' </summary>
        Public Function DecryptPayload(ByVal cipherText() As Byte) As Byte()
            ' Decrypts a cipher text using the currently selected key
            ' AES-OFB Decryption
            AESEngine.AES_OFB(encKey, AuthData.IV, cipherText, False)
            Return cipherText
        End Function

        ''' <summary>
        ''' Computes an 8-byte tag: AES CBC-MAC under authKey over the header bytes from AuthData
        ''' and the payload, truncated to its first 8 bytes. AuthData fields must be set for this
        ''' frame before the call.
        ''' </summary>
        Public Function MakeAuthTag(ByVal payload() As Byte) As Byte()
            ' This function generates our Authentication Tag for packet transmission.
            ' Generates the defined fields from the Z-Wave security specifications

            ' First 16 byte array containing our Message Authentication Code & IV
            Dim MAC As Byte() = New Byte(15) {}

            ' PAYLOAD CONTENTS ARE:
            ' Initialization Vector 16-bytes (128-bits)
            ' HOME_ID (4 bytes)
            ' SOURCE_ID (1 byte)
            ' FRAME_CONTROL_HEADER (1 byte)
            ' WAKE_UP_BEAM_HEADER (1 byte - for future use)
            ' DESTINATION_ID 
            ' DATA_LENGTH
            ' ENCAPSULATION_COMMANDS
            ' Then AES_CBCMAC TO GET THE MAC TAG

            Global_Utils.fDEBUG_ZW("AuthTag IV:" & DisplayAsBytes(AuthData.IV))
            ' AuthData.ToByteArray supplies the header part. Changing SH, node ids or
            ' PayloadLength after this point would not affect this tag.
            AESEngine.AES_CBCMAC(authKey, AuthData.ToByteArray(), payload, MAC)

            ' Second 8 byte array containing our AuthTag
            'Message Authentication Code For Final command send
            Dim AuthTag As Byte() = New Byte(7) {}


            ' Only the first 8 of the 16 MAC bytes are kept. VerifyAuthTag truncates the same way.
            For i As Integer = 0 To 7

                AuthTag(i) = MAC(i)

            Next

            ' Our AuthTag should be built, return it now
            Return AuthTag

        End Function

        ''' <summary>
        ''' Takes a whole received command, recomputes the tag over its ciphertext and compares it
        ''' with the last 8 bytes. It relies on ProcessIncomingSecure having set AuthData's IV, node
        ''' ids and length first.
        ''' </summary>
        Public Function VerifyAuthTag(ByVal payload() As Byte) As Boolean
            ' The ciphertext length is payload.Length - 19; for a 22-byte command that is 3 bytes,
            ' copied from indices 10 to 12.
            Dim RecievedMac(payload.Length - 20) As Byte
            For cmd As Integer = 10 To (RecievedMac.Length + 9)
                RecievedMac(cmd - 10) = payload(cmd)
            Next

            Dim AuthTagIN(7) As Byte
            ' Skips the receiver nonce id that follows the ciphertext. For 22 bytes the tag is
            ' read from indices 14 to 21.
            For cmd As Integer = (10 + RecievedMac.Length + 1) To (payload.Length - 1)
                AuthTagIN(cmd - (10 + RecievedMac.Length + 1)) = payload(cmd)
            Next

            ' First 16 byte array containing our Message Authentication Code
            Dim MAC As Byte() = New Byte(15) {}

            'Initialization Vector 16-bytes (128-bits)
            'HOME_ID (4 bytes)
            'SOURCE_ID (1 byte)
            'FRAME_CONTROL_HEADER (1 byte)
            'WAKE_UP_BEAM_HEADER (1 byte)

            'DESTINATION_ID
            'DATA_LENGTH
            ' ENCAPSULATION_COMMANDS 
            ' Then AES_CBCMAC TO GET THE MAC TAG

            AESEngine.AES_CBCMAC(authKey, AuthData.ToByteArray(), RecievedMac, MAC)

            ' Second 8 byte array containing our AuthTag
            'Message Authentication Code For Final command send
            Dim AuthTag As Byte() = New Byte(7) {}
            ' The same 8-byte truncation as MakeAuthTag, so the two sides compare equal-length
            ' arrays.
            For i As Integer = 0 To 7

                AuthTag(i) = MAC(i)

            Next

            ' Lets return if it's OK or not. :-)
            Return IIf(ByteArrayEquals(AuthTag, AuthTagIN), True, False)

        End Function

        ''' <summary>
        ''' Loads the encrypted network and authentication keys.
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub LoadKeys()
            ' Derives authKey and encKey from networkKey, so both return to network-key values.
            ' Each is AES-ECB applied with networkKey to a 16-byte block of one repeated byte, a
            ' different byte for each key.
            Dim key() As Byte

            ' Calculate the authentication key from the network key.
            key = ZWaveAES.RepeatByte16(&H55) ' authentication key
            ' RepeatByte16 returns a 16-byte block, so each derived key is one AES block.
            AESEngine.AES_ECB(networkKey, key, authKey)

            ' Calculate the encryption key from the network key.
            key = ZWaveAES.RepeatByte16(&HAA)  ' encryption key
            AESEngine.AES_ECB(networkKey, key, encKey)
        End Sub

        ''' <summary>
        ''' Loads the encrypted network and authentication keys.
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub LoadKeys(ByVal verify As Boolean, ByVal tempNodeId As Byte)
            ' Installs keys derived from temporaryExchangeKey. With verify False it always does so
            ' and binds them to tempNodeId; with verify True it does so only when tempNodeId is
            ' the bound node, and otherwise changes nothing.
            Dim key() As Byte

            ' After the timer or a secure send sets temporaryExchangeNodeId to 0, a verify call
            ' with a real node id no longer matches.
            If verify AndAlso tempNodeId = temporaryExchangeNodeId Then

                ' Calculate the authentication key from the exchangekey.
                key = ZWaveAES.RepeatByte16(&H55) ' authentication key
                AESEngine.AES_ECB(temporaryExchangeKey, key, authKey)

                ' Calculate the encryption key from the exchangekey
                key = ZWaveAES.RepeatByte16(&HAA)  ' encryption key
                AESEngine.AES_ECB(temporaryExchangeKey, key, encKey)
            ElseIf Not verify Then
                ' Binding happens before the keys are computed, so a later verify call for the
                ' same node is accepted.
                temporaryExchangeNodeId = tempNodeId
                ' Calculate the authentication key from the exchangekey.
                key = ZWaveAES.RepeatByte16(&H55) ' authentication key
                AESEngine.AES_ECB(temporaryExchangeKey, key, authKey)

                ' Calculate the encryption key from the exchangekey.
                key = ZWaveAES.RepeatByte16(&HAA)  ' encryption key
                AESEngine.AES_ECB(temporaryExchangeKey, key, encKey)
            Else
                'Do nothing, invalid key.
            End If
        End Sub

        ''' <summary>
        ''' Sends the network key to nodeId under the exchange key. It resets the exchange key,
        ''' switches to keys derived from it, and sends the key-set frame through ZW_SendDataSecure,
        ''' which restores network-derived keys after encrypting.
        ''' </summary>
        Public Function NetworkKeySet(ByVal nodeId As Byte) As Communication.TXStatus

            Try
                Dim rv As Communication.TXStatus

                Dim ZWInterface As ZwaveAPI = Nothing
                ' The interface lookup comes first, so a node with no working interface fails
                ' before any key state changes.
                ZWInterface = ZWave_Utils.GetInterfaceZWAPI(nodeId)
                If ZWInterface Is Nothing Then
                    Global_Utils.fDEBUG_ZW("NetworkKeySet is being called, but the Z-Wave interface returned for this node (" & nodeId.ToString & ") is NOTHING")
                    Global_Utils.WriteMon("Error", "A Z-Wave network secure key could not be set because a Z-Wave interface in the system is inoperable.", "")
                    Return Communication.TXStatus.CompleteFail
                End If

                ' This sends the network key packet.
                ' Take care of the keyset
                Me.NetworkKeyExchangeKeySet(False, New Byte() {&H0, &H0})

                ' The frame is built from networkKey as it is at this moment; a later
                ' GenerateNetworkKey does not change a frame already built.
                Dim keySetFrame As Byte() = Zensys.ZWave.FrameGenerator.Zw_NetworkKeySetFrame(networkKey)

                ' Must come after NetworkKeyExchangeKeySet so the derived keys reflect the reset
                ' exchange key.
                LoadKeys(False, nodeId)

                ' This should return TRUE if it was successfully resolved. ie After response from node.
                rv = Communication.TXStatus.ResMissing

                ' The ResMissing value set just above is always replaced by this call's result.
                rv = ZW_SendDataSecure(nodeId, keySetFrame, CType(keySetFrame.Length, Byte), False, 0, False, ZWInterface)

                Return rv

            Catch ex As Exception

                Global_Utils.WriteMon("Z-Wave Error", "Exception setting the network key while adding a secure node (" & Erl().ToString & "):" & ex.Message, "")
                Global_Utils.fDEBUG_ZW("Exception setting the network key while adding a secure node (" & Erl().ToString & "):" & ex.Message)
                Return Communication.TXStatus.CompleteFail

            End Try

        End Function

        ''' <summary>
        ''' Sets temporaryExchangeKey either from 20 random digits (generate True) or from a
        ''' caller-supplied array of 20 digits. Each pair of digits becomes one byte and bytes 10 to
        ''' 15 are zero.
        ''' </summary>
        Public Sub NetworkKeyExchangeKeySet(ByVal generate As Boolean, ByVal tempOctalKey() As Byte)

            If generate Then

                Dim randomBuffcnt As Integer = 0
                Dim RandomBuffer As Byte() = New Byte(7) {}
                ' Get our random number buffer from our PRNG
                PRNG.PRNGOutput(RandomBuffer)

                ' Fill our temporaryOctalExchangeKey buffer with random values, all where the value may not exceed 7.
                Dim bufferByteCount As Integer = 0
                ' Rejection sampling: only PRNG bytes below 8 are kept, so each digit is uniform
                ' over 0 to 7. On average about 32 random bytes are drawn per kept digit, in
                ' batches of 8.
                While bufferByteCount < 20
                    If randomBuffcnt = 8 Then
                        ' Refresh our array, we only have 8 bytes in the array
                        PRNG.PRNGOutput(RandomBuffer)
                        randomBuffcnt = 0

                    End If
                    ' randomBuffcnt advances whether or not the byte was kept, and the buffer is
                    ' refilled once all 8 bytes are used.
                    If RandomBuffer(randomBuffcnt) < 8 Then
                        temporaryOctalExchangeKey(bufferByteCount) = RandomBuffer(randomBuffcnt)
                        bufferByteCount += 1
                    End If

                    randomBuffcnt += 1
                End While
                ' Build our expected key
                Dim octalKeyCount As Integer = 0
                ' Two digits per byte: the first is shifted left 4 and the second ORed in. Digits
                ' 6 and 2 give &H62, so every byte lies between &H00 and &H77.
                For i As Integer = 0 To 15
                    If i < 10 Then
                        ' The Byte shift stays within range because each digit is at most 7,
                        ' giving at most 112 before the OR.
                        Dim tmp As Byte = temporaryOctalExchangeKey(octalKeyCount) << 4
                        octalKeyCount += 1
                        tmp = tmp Or temporaryOctalExchangeKey(octalKeyCount)
                        temporaryExchangeKey(i) = tmp
                        octalKeyCount += 1
                    Else
                        ' cap it at 11 for a 20 byte key.
                        temporaryExchangeKey(i) = 0
                    End If
                Next i


            Else
                Dim tempKeyTemp(15) As Byte
                ' Only a 20-element array is converted. Any other length, including the 2-byte
                ' arrays used in scheme negotiation, skips the loop and the 16-byte tempKeyTemp is
                ' copied as allocated.
                If tempOctalKey.Length = 20 Then
                    Dim octalKeyCount As Integer = 0
                    For i As Integer = 0 To 15
                        If i < 10 Then
                            Dim tmp As Byte = tempOctalKey(octalKeyCount) << 4
                            octalKeyCount += 1
                            tmp = tmp Or tempOctalKey(octalKeyCount)
                            tempKeyTemp(i) = tmp
                            octalKeyCount += 1
                        Else
                            ' cap it at 11 for a 20 byte key.
                            tempKeyTemp(i) = 0
                        End If
                    Next i
                End If
                ' If the inputed key is invalid the tempKeyTemp will be empty and the security communications will fail.
                For i As Integer = 0 To 15
                    ' tempKeyTemp always has 16 elements, so every index takes the first branch
                    ' and the whole buffer is copied into temporaryExchangeKey.
                    If i < tempKeyTemp.Length Then
                        temporaryExchangeKey(i) = tempKeyTemp(i)
                    Else
                        temporaryExchangeKey(i) = 0
                    End If
                Next

            End If
        End Sub

#End Region

#End Region

#Region "Debug Helper Functions"
        ''' <summary>
        ''' Formats bytes through ZwaveAPI.Debug_Frame for the debug and secure logs.
        ''' </summary>
        Private Shared Function DisplayAsBytes(ByVal bytes() As Byte) As String
            Return ZwaveAPI.Debug_Frame(bytes)
        End Function

#End Region

#Region "Comparison Functions"
        ''' <summary>
        ''' Compares byte arrays (helper function)
        ''' </summary>
        ''' <param name="array1"></param>
        ''' <param name="array2"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function ByteArrayEquals(ByVal array1() As Byte, ByVal array2() As Byte) As Boolean
            ' Two Nothing arrays count as equal; one Nothing, or a length mismatch, returns False
            ' before any byte comparison.
            If array1 Is Nothing AndAlso array2 Is Nothing Then Return True
            If array1 Is Nothing OrElse array2 Is Nothing Then Return False
            If array1.Length <> array2.Length Then Return False
            For i As Integer = 0 To (array1.Length - 1)
                If array1(i) <> array2(i) Then
                    Return False
                End If
            Next
            Return True
        End Function

#End Region

    End Class
End Namespace
