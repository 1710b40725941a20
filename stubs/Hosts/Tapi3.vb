' Stand-in for TAPI 3 and the NBX phone switch behind it (JulMar.Tapi3; a device, not to be
' had here). The switch's lines are configured in TTapi.Lines; calls change state as a switch
' would and raise TE_CALLSTATE, TE_CALLNOTIFICATION and TE_CALLINFOCHANGE on the TTapi that
' opened the line, on TAPI's own event thread, in the order they happened, and as from a switch
' some milliseconds after the request that caused them. A test or a try makes the far end call in with TAddress.OfferCall and hang
' up with TCall.HangUpFarEnd; TTapi.Line finds the open line of an extension.
Namespace JulMar.Tapi3

    Public Enum TAPIMEDIATYPES
        AUDIO = 8
    End Enum

    Public Enum LINEADDRESSTYPES
        PhoneNumber = 1
    End Enum

    Public Enum CALLINFO_STRING
        CallerIDName
        CallerIDNumber
        CalledIDNumber
        RedirectingIDNumber
        RedirectionIDNumber
    End Enum

    Public Enum CALLINFOCHANGE_CAUSE
        CallId = 3
    End Enum

    Public Enum CALL_STATE
        Idle
        InProgress
        Connected
        Disconnected
        Offering
    End Enum

    Public Enum DISCONNECT_CODE
        Normal
    End Enum

    Public Enum CALL_PRIVILEGE
        Owner = 1
        Monitor = 2
    End Enum

    Public Class TapiException
        Inherits Exception
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class TapiCallStateEventArgs
        Inherits EventArgs
        Public ReadOnly Property [Call] As TCall
        Public Sub New(ByVal theCall As TCall)
            Me.Call = theCall
        End Sub
    End Class

    Public Class TapiCallNotificationEventArgs
        Inherits TapiCallStateEventArgs
        Public Sub New(ByVal theCall As TCall)
            MyBase.New(theCall)
        End Sub
    End Class

    Public Class TapiCallInfoChangeEventArgs
        Inherits TapiCallStateEventArgs
        Public ReadOnly Property Cause As CALLINFOCHANGE_CAUSE
        Public Sub New(ByVal theCall As TCall, ByVal cause As CALLINFOCHANGE_CAUSE)
            MyBase.New(theCall)
            Me.Cause = cause
        End Sub
    End Class

    Public Class TTapi
        ''' <summary>The switch's lines: address name and dialable address (the extension).</summary>
        Public Shared ReadOnly Lines As New Dictionary(Of String, String) From {{"NBX Line 1001", "1001"}}
        Private Shared ReadOnly OpenLines As New List(Of TAddress)

        Public Event TE_CALLSTATE As EventHandler(Of TapiCallStateEventArgs)
        Public Event TE_CALLNOTIFICATION As EventHandler(Of TapiCallNotificationEventArgs)
        Public Event TE_CALLINFOCHANGE As EventHandler(Of TapiCallInfoChangeEventArgs)

        Public ReadOnly Property Addresses As New List(Of TAddress)

        Private Const Latency As Integer = 30
        Private ReadOnly m_Events As New Concurrent.BlockingCollection(Of KeyValuePair(Of Date, Action))
        Private m_Pending As Integer

        Public Sub Initialize()
            For Each line As KeyValuePair(Of String, String) In Lines
                Addresses.Add(New TAddress(Me, line.Key, line.Value))
            Next
            Dim eventThread As New Threading.Thread(AddressOf Deliver) With {.IsBackground = True, .Name = "TAPI events"}
            eventThread.Start()
        End Sub

        ''' <summary>True while events that have happened are not yet delivered.</summary>
        Public ReadOnly Property EventsPending As Boolean
            Get
                Return m_Pending > 0
            End Get
        End Property

        Private Sub Deliver()
            For Each raise As KeyValuePair(Of Date, Action) In m_Events.GetConsumingEnumerable()
                Dim wait As TimeSpan = raise.Key.AddMilliseconds(Latency) - Now
                If wait > TimeSpan.Zero Then Threading.Thread.Sleep(wait)
                raise.Value.Invoke()
                Threading.Interlocked.Decrement(m_Pending)
            Next
        End Sub

        Private Sub Post(ByVal raise As Action)
            Threading.Interlocked.Increment(m_Pending)
            m_Events.Add(New KeyValuePair(Of Date, Action)(Now, raise))
        End Sub

        Public Sub Shutdown()
            m_Events.CompleteAdding()
            SyncLock OpenLines
                OpenLines.RemoveAll(Function(a) a.Owner Is Me)
            End SyncLock
        End Sub

        ''' <summary>The line most recently opened for this extension, or Nothing.</summary>
        Public Shared Function Line(ByVal dialableAddress As String) As TAddress
            SyncLock OpenLines
                Return OpenLines.FindLast(Function(a) a.DialableAddress = dialableAddress)
            End SyncLock
        End Function

        Friend Sub Opened(ByVal address As TAddress)
            SyncLock OpenLines
                OpenLines.Add(address)
            End SyncLock
        End Sub

        Friend Sub Notify(ByVal theCall As TCall)
            Post(Sub() RaiseEvent TE_CALLNOTIFICATION(Me, New TapiCallNotificationEventArgs(theCall)))
        End Sub

        Friend Sub StateChanged(ByVal theCall As TCall, ByVal state As CALL_STATE)
            Post(Sub()
                     theCall.Reached(state)
                     RaiseEvent TE_CALLSTATE(Me, New TapiCallStateEventArgs(theCall))
                 End Sub)
        End Sub

        Friend Sub InfoChanged(ByVal theCall As TCall, ByVal cause As CALLINFOCHANGE_CAUSE)
            Post(Sub() RaiseEvent TE_CALLINFOCHANGE(Me, New TapiCallInfoChangeEventArgs(theCall, cause)))
        End Sub
    End Class

    Public Class TAddress
        Public ReadOnly Property Owner As TTapi
        Public ReadOnly Property AddressName As String
        Public ReadOnly Property DialableAddress As String
        ''' <summary>Every call made or offered on this line, oldest first.</summary>
        Public ReadOnly Property Calls As New List(Of TCall)

        Friend Sub New(ByVal owner As TTapi, ByVal name As String, ByVal dialable As String)
            Me.Owner = owner
            AddressName = name
            DialableAddress = dialable
        End Sub

        Public Sub Open(ByVal mediaTypes As TAPIMEDIATYPES)
            If (mediaTypes And TAPIMEDIATYPES.AUDIO) = 0 Then Throw New TapiException("The line offers audio only.")
            Owner.Opened(Me)
        End Sub

        Public Function CreateCall(ByVal number As String, ByVal addressType As LINEADDRESSTYPES, ByVal mediaTypes As TAPIMEDIATYPES) As TCall
            Dim theCall As New TCall(Me, DialableAddress, String.Empty, number, String.Empty, String.Empty)
            Calls.Add(theCall)
            Return theCall
        End Function

        ''' <summary>For a test or a try: the far end calls this line with its caller ID.</summary>
        Public Function OfferCall(ByVal callerNumber As String, ByVal callerName As String, Optional ByVal redirectingNumber As String = "", Optional ByVal redirectionNumber As String = "", Optional ByVal calledNumber As String = Nothing) As TCall
            Dim theCall As New TCall(Me, callerNumber, callerName, If(calledNumber, DialableAddress), redirectingNumber, redirectionNumber)
            Calls.Add(theCall)
            Owner.Notify(theCall)
            theCall.ChangeState(CALL_STATE.Offering)
            Owner.InfoChanged(theCall, CALLINFOCHANGE_CAUSE.CallId)
            Return theCall
        End Function
    End Class

    Public Class TCall
        Implements IDisposable

        Private ReadOnly m_Address As TAddress
        Private ReadOnly m_Info As New Dictionary(Of CALLINFO_STRING, String)

        Private m_State As CALL_STATE = CALL_STATE.Idle
        ''' <summary>The state as the application last heard of it.</summary>
        Public ReadOnly Property CallState As CALL_STATE = CALL_STATE.Idle
        Public ReadOnly Property Privilege As CALL_PRIVILEGE = CALL_PRIVILEGE.Owner
        ''' <summary>Where a blind transfer sent the call, or Nothing.</summary>
        Public ReadOnly Property TransferredTo As String

        Friend Sub New(ByVal address As TAddress, ByVal callerNumber As String, ByVal callerName As String, ByVal calledNumber As String, ByVal redirecting As String, ByVal redirection As String)
            m_Address = address
            m_Info(CALLINFO_STRING.CallerIDNumber) = callerNumber
            m_Info(CALLINFO_STRING.CallerIDName) = callerName
            m_Info(CALLINFO_STRING.CalledIDNumber) = calledNumber
            m_Info(CALLINFO_STRING.RedirectingIDNumber) = redirecting
            m_Info(CALLINFO_STRING.RedirectionIDNumber) = redirection
        End Sub

        Public Function CallInfo(ByVal which As CALLINFO_STRING) As String
            Return m_Info(which)
        End Function

        ''' <summary>Starts an outgoing call; the switch connects it at once.</summary>
        Public Sub Connect(ByVal synchronous As Boolean)
            ChangeState(CALL_STATE.Connected)
        End Sub

        Public Sub Answer()
            If m_State <> CALL_STATE.Offering Then Throw New TapiException("Only an offered call can be answered.")
            ChangeState(CALL_STATE.Connected)
        End Sub

        Public Sub Disconnect(ByVal code As DISCONNECT_CODE)
            ChangeState(CALL_STATE.Disconnected)
        End Sub

        ''' <summary>Sends the call on to the number, which must be dialable (digits, * and #).</summary>
        Public Sub BlindTransfer(ByVal number As String)
            If m_State = CALL_STATE.Disconnected OrElse Not Text.RegularExpressions.Regex.IsMatch(If(number, ""), "^[\d*#]+$") Then
                Throw New TapiException("Cannot transfer to '" & number & "'.")
            End If
            _TransferredTo = number
            ChangeState(CALL_STATE.Disconnected)
        End Sub

        ''' <summary>For a test or a try: the far end hangs up.</summary>
        Public Sub HangUpFarEnd()
            ChangeState(CALL_STATE.Disconnected)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        Friend Sub ChangeState(ByVal state As CALL_STATE)
            If m_State = state Then Return
            m_State = state
            m_Address.Owner.StateChanged(Me, state)
        End Sub

        Friend Sub Reached(ByVal state As CALL_STATE)
            _CallState = state
        End Sub
    End Class

End Namespace
