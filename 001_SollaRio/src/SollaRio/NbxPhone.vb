' Wraps a TAPI 3 session so that it drives one NBX phone address. The constructor picks and opens
' that address, the public methods place, answer, transfer and drop calls on it, and TAPI events
' keep the state current. Two fields hold that state: phonecall is the active call and
' newincomingcall the ringing one. The event handlers move a ringing call into phonecall once it
' connects, and clear either field once its call disconnects. Callers learn of changes through the
' OnNewCall, OnCallAnswered, OnCallDisconnect and OnError events and the returned status codes.
' Dial passes every number through the nested PhoneNumberTranslator, which adds access codes and
' prefixes taken from registry dialing rules.
Imports JulMar.Tapi3
Imports System.Text
Imports System.Text.RegularExpressions

Namespace SollaRio


Public Class NbxPhone

	''' <summary>
	''' Status codes returned by Answer, Dial, HangUp and Transfer and passed to OnError.
	''' NBXPHONE_ERROR_OK means the request was handed to TAPI, not that the call has reached any
	''' particular state.
	''' </summary>
	Public Enum NBXPHONE_ERROR
		NBXPHONE_ERROR_OK
		NBXPHONE_ERROR_WOULDDISCONNECTCURRENTCALL
		NBXPHONE_ERROR_INVALIDCALLSPECIFIED
		NBXPHONE_ERROR_TSPCRASHED
		NBXPHONE_ERROR_WOULDHAVEDIALED911
		NBXPHONE_ERROR_COULDNOTPICKUPCALL
		NBXPHONE_ERROR_COULDNOTINITIALIZE
        NBXPHONE_ERROR_CANNOTTRANSFER
    End Enum

	''' <summary>
	''' TAPI session. WithEvents is what lets the three Handles subs further down receive its
	''' call-info, notification and call-state events.
	''' </summary>
	Private WithEvents thePhone As TTapi
	''' <summary>
	''' Active call. Dial sets it directly, and ClearCalled sets it when a ringing call connects.
	''' HangUp, Answer or Dial clear it when told to drop it, and ClearCalled clears it when it
	''' disconnects.
	''' </summary>
	Private phonecall As TCall
	''' <summary>
	''' The single address opened by the constructor. Every outgoing call is created on it, and its
	''' dialable address is used both to filter incoming calls and to build the HangUp(False)
	''' transfer target.
	''' </summary>
	Private defaultline As TAddress
    ''' <summary>
    ''' Ringing call waiting to be answered, set by newincomingcallinventor. A later offer simply
    ''' overwrites it.
    ''' </summary>
    Private newincomingcall As TCall

	''' <summary>
	''' Initializes TAPI and opens one address whose name matches Globalization.RegexMatchNBX. Every
	''' outcome that leaves defaultline empty ends in an exception, so a constructed object has an
	''' open line.
	''' </summary>
	Public Sub New()

		thePhone = New TTapi
		defaultline = Nothing
		phonecall = Nothing
        newincomingcall = Nothing
        Dim AvailableNbx As List(Of TAddress)
        Dim MyChoice As String
        Dim MyConfirmedChoice As String
        Dim OutPutLine As TAddress
        Dim MyChoicesFullString As String


        AvailableNbx = New List(Of TAddress)
        MyConfirmedChoice = String.Empty
		Me.thePhone.Initialize()

		'Find  locations
		For Each s As TAddress In Me.thePhone.Addresses
			' Only addresses whose AddressName matches the pattern are candidates; the rest of
			' thePhone.Addresses is ignored.
			If Regex.IsMatch(s.AddressName, Globalization.RegexMatchNBX) Then
				AvailableNbx.Add(s)
			End If
		Next

        If AvailableNbx.Count <> 0 Then
            If AvailableNbx.Count = 1 Then
                Try
                    ' A single candidate is opened without asking. A TapiException from Open is
                    ' replaced by the generic exception.
                    AvailableNbx(0).Open(TAPIMEDIATYPES.AUDIO)
                    Me.defaultline = AvailableNbx(0)
                Catch ex As TapiException
                    Throw New Exception("Unable to obtain NBX Portal.")
                End Try
            ElseIf AvailableNbx.Count > 1 Then
                'We have multiple to choose from.
                Do
                    ' Reset on each pass so the message built below lists the candidates only
                    ' once.
                    MyChoicesFullString = String.Empty
                    Try
                        ' A choice saved by an earlier run is tried first. If the file cannot be
                        ' read, including when it does not exist, the user is asked through
                        ' InputBox instead.
                        MyChoice = My.Computer.FileSystem.ReadAllText(Globalization.NbxFileName)
                    Catch ex As Exception
                        MyChoice = InputBox(Globalization.NbxChooseOneString, Globalization.NbxPhoneUseTapiPhoneAddressDialog, Globalization.NullString)
                    End Try

                    ' A choice equal to Globalization.NullString, the same value the InputBox is
                    ' given as its default, aborts construction instead of looping again.
                    If MyChoice = Globalization.NullString Then
                        Throw New Exception("Unable to obtain NBX Portal.")
                    End If

                    ' Compares the choice with every candidate's DialableAddress while building
                    ' the list shown on failure. The loop does not stop at a match, so with
                    ' duplicate addresses the last matching one is used.
                    For Each s As TAddress In AvailableNbx
                        MyChoicesFullString = MyChoicesFullString & s.DialableAddress & " "
                        If s.DialableAddress = MyChoice Then
                            MyConfirmedChoice = MyChoice
                            OutPutLine = s
                            Try
                                ' Saves the confirmed choice so later runs skip the prompt. A
                                ' failed write is ignored and only means the user is prompted next
                                ' time.
                                My.Computer.FileSystem.WriteAllText(Globalization.NbxFileName, MyConfirmedChoice, False)
                            Catch ex As Exception
                            End Try
                        End If
                    Next

                    ' When nothing matched, the saved file is deleted so the next pass fails to
                    ' read it and falls back to the InputBox, and the valid addresses are shown.
                    ' Example: a saved "4021" with candidates "4001" and "4002" deletes the file,
                    ' shows "4001 4002 ", then prompts.
                    If MyConfirmedChoice = String.Empty Then
                        Try
                            My.Computer.FileSystem.DeleteFile(Globalization.NbxFileName)
                        Catch ex As Exception
                        End Try
                        MsgBox(Globalization.NbxPhoneChoicesString & MyChoicesFullString, MsgBoxStyle.Exclamation, Globalization.NbxPhoneWhichOneString)
                    End If


                Loop While MyConfirmedChoice = String.Empty
                Try
                    ' Opened only after a choice is confirmed; leaving the loop always means
                    ' OutPutLine was assigned in the matching pass.
                    OutPutLine.Open(TAPIMEDIATYPES.AUDIO)
                    Me.defaultline = OutPutLine
                Catch ex As TapiException
                    Throw New Exception("Unable to obtain NBX Portal.")
                End Try
            End If
        End If


        ' With candidates present every failure has already thrown, so an empty line here means no
        ' address matched the pattern.
        If Not (Me.defaultline Is Nothing) Then
            Exit Sub
        Else
            Throw New Exception("Unable to obtain NBX Portal.")
        End If

    End Sub


    ''' <summary>
    ''' If we are on a line, returns the name of the called party
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property CallerAlpha() As Object
		Get
			If Me.phonecall Is Nothing Then
				Return Globalization.NullString
			Else
				' Reads the active call, not the ringing one. With no active call the caller gets
				' Globalization.NullString rather than a call property.
				Return Me.phonecall.CallInfo(CALLINFO_STRING.CallerIDName)
			End If
		End Get
	End Property

    ''' <summary>
    ''' If we are on a line, returns the number of the called party
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property CallerID() As Object
		Get
			If Me.phonecall Is Nothing Then
				Return Globalization.NullString
			Else
				Return Me.phonecall.CallInfo(CALLINFO_STRING.CallerIDNumber)
			End If
		End Get
	End Property


    ''' <summary>
    ''' Returns true if we are on a call
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property OnCall() As Boolean
		Get
			' Only tests the field, so a call that TAPI has dropped still counts until ClearCalled
			' sees its Disconnected state.
			Return Not (Me.phonecall Is Nothing)
		End Get
	End Property

    ''' <summary>
    ''' Returns True if there is someone calling
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Ringing() As Boolean
		Get
            ' Stays True from newincomingcallinventor until ClearCalled sees the call connect or
            ' disconnect, or HangUp(False) drops it.
            Return Not (Me.newincomingcall Is Nothing)
		End Get
	End Property

    ''' <summary>
    ''' Raised by ClearCalled when the ringing call connects, after it has already been moved into
    ''' phonecall.
    ''' </summary>
    Public Event OnCallAnswered()

    ''' <summary>
    ''' True when the active call ended, False when the ringing call went away unanswered or was
    ''' sent off by HangUp(False).
    ''' </summary>
    Public Event OnCallDisconnect(ByVal HungUpPrimaryCaller As Boolean)

    ''' <summary>
    ''' Carries the code and the number involved: the translated number for a refused dial, or the
    ''' target number for a failed transfer.
    ''' </summary>
    Public Event OnError(ByVal ErrCode As NBXPHONE_ERROR, ByVal ErrString As String)

    ''' <summary>
    ''' OnCall is the flag that newincomingcallinventor derives from the call's redirect fields.
    ''' </summary>
    Public Event OnNewCall(ByVal CallerID As String, ByVal CallerAlpha As String, ByVal OnCall As Boolean)


    ''' <summary>
    ''' Answers a waiting call
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Answer() As NBXPHONE_ERROR

        ' The default keeps any active call, so while one is in progress this returns
        ' NBXPHONE_ERROR_WOULDDISCONNECTCURRENTCALL and answers nothing.
        Return Answer(False)

    End Function


    ''' <summary>
    ''' Answers a waiting call.  Optionally disconnect any existing actie call
    ''' </summary>
    ''' <param name="DisconnectFirst"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Answer(ByVal DisconnectFirst As Boolean) As NBXPHONE_ERROR

        Dim RetVal As NBXPHONE_ERROR

        RetVal = NBXPHONE_ERROR.NBXPHONE_ERROR_OK

        ' OK below only means the answer request was issued. The call stays in newincomingcall
        ' until its Connected state arrives.
        If Me.newincomingcall Is Nothing Then
            Return NBXPHONE_ERROR.NBXPHONE_ERROR_INVALIDCALLSPECIFIED
        Else
            'A Call must be waiting

            If Me.phonecall Is Nothing Then
                'There is no current active call
                Me.newincomingcall.Answer()
                Return (RetVal)
            Else
                'There is a current active call
                If Not DisconnectFirst Then
                    Return NBXPHONE_ERROR.NBXPHONE_ERROR_WOULDDISCONNECTCURRENTCALL
                Else
                    'Passed a yes to disconnecting the current call
                    Me.phonecall.Disconnect(DISCONNECT_CODE.Normal)
                    ' Dropping the active call here raises no OnCallDisconnect, unlike Dial with
                    ' HangUpExisting. Because phonecall is cleared before the state event arrives,
                    ' ClearCalled cannot report it later either.
                    Me.phonecall.Dispose()
                    Me.phonecall = Nothing
                    Me.newincomingcall.Answer()
                    Return (RetVal)
                End If
            End If

        End If


    End Function

    ''' <summary>
    ''' Starts a dial sequence on a specific line
    ''' </summary>
    ''' <param name="PhoneNumber">Number to dial</param>
    ''' <returns>Error code.  Built in errors existing.</returns>
    ''' <remarks></remarks>
    Public Function Dial(ByVal PhoneNumber As String) As NBXPHONE_ERROR

        ' The default refuses to drop an active call.
        Return Dial(PhoneNumber, False)

    End Function

    ''' <summary>
    ''' Starts a dial sequence on a specific line
    ''' </summary>
    ''' <param name="PhoneNumber">Number to dial</param>
    ''' <param name="HangUpExisting">Should we hang-up the existing call (if it exists)?</param>
    ''' <returns>Error code.  Built in errors existing.</returns>
    ''' <remarks></remarks>
    Public Function Dial(ByVal PhoneNumber As String, ByVal HangUpExisting As Boolean) As NBXPHONE_ERROR

        Dim RetVal As NBXPHONE_ERROR
        ' A new translator is made per dial; it keeps no state between calls.
        Dim DialNumber As New PhoneNumberTranslator

        RetVal = NBXPHONE_ERROR.NBXPHONE_ERROR_OK



        ' Translation runs before the emergency check, so that check sees the translated string,
        ' including any access codes or prefixes the translator placed in front.
        PhoneNumber = DialNumber.TranslatePhoneNumber(PhoneNumber)

        ' Guards the Substring call, which would throw on strings shorter than three characters.
        If PhoneNumber.Length >= 3 Then
            If PhoneNumber.Substring(0, 3) = "911" Then
                RaiseEvent OnError(NBXPHONE_ERROR.NBXPHONE_ERROR_WOULDHAVEDIALED911, (PhoneNumber))
                Return (NBXPHONE_ERROR.NBXPHONE_ERROR_WOULDHAVEDIALED911)
            End If
        End If

        ' The refusal checks all run before a call is created, so a refused dial leaves the
        ' current call and both fields untouched.
        If Not (Me.phonecall Is Nothing) Then

            'Hang up the current line?
            If HangUpExisting Then
                ' The old call is disconnected and reported, as HangUp does.
                Me.phonecall.Disconnect(DISCONNECT_CODE.Normal)
                Me.phonecall.Dispose()
                Me.phonecall = Nothing
                RaiseEvent OnCallDisconnect(True)
            Else
                Return (NBXPHONE_ERROR.NBXPHONE_ERROR_WOULDDISCONNECTCURRENTCALL)
            End If

        End If

        ' The new call becomes the active call immediately. Connect(False) returns without waiting
        ' for the far end, so OK means the call was placed, not answered.
        Me.phonecall = Me.defaultline.CreateCall(PhoneNumber, LINEADDRESSTYPES.PhoneNumber, TAPIMEDIATYPES.AUDIO)
        phonecall.Connect(False)
        Return (RetVal)

    End Function

    ''' <summary>
    ''' Ends the TAPI session when the object is collected. The Finally block makes sure
    ''' MyBase.Finalize runs even if Shutdown throws.
    ''' </summary>
    Protected Overrides Sub Finalize()

        Try
            Me.thePhone.Shutdown()
        Finally
            MyBase.Finalize()
        End Try

    End Sub

    ''' <summary>
    ''' Hangs up the current call, if it exists
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function HangUp() As NBXPHONE_ERROR

        ' The default targets the active call.
        Return HangUp(True)

    End Function

    ''' <summary>
    ''' Hangs up the current call, if it exists
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function HangUp(ByVal HangUpPrimaryCall As Boolean) As NBXPHONE_ERROR


        Dim RetVal As NBXPHONE_ERROR

        RetVal = NBXPHONE_ERROR.NBXPHONE_ERROR_OK

        ' False selects the ringing call, which is not disconnected but sent away with
        ' BlindTransfer.
        If HangUpPrimaryCall Then
            If Me.phonecall Is Nothing Then
                Return NBXPHONE_ERROR.NBXPHONE_ERROR_INVALIDCALLSPECIFIED
            Else
                Me.phonecall.Disconnect(DISCONNECT_CODE.Normal)
                Me.phonecall.Dispose()
                Me.phonecall = Nothing
                ' The event is raised here because phonecall is already cleared, so ClearCalled
                ' will not match the later Disconnected state.
                RaiseEvent OnCallDisconnect(True)
                Return (RetVal)
            End If

        Else
            If Me.newincomingcall Is Nothing Then
                Return NBXPHONE_ERROR.NBXPHONE_ERROR_INVALIDCALLSPECIFIED
            Else
                ' The target string joins "*69", this line's dialable address and
                ' Globalization.NbxHangUpTransferSuffix. No exception handling wraps this, so a
                ' failing BlindTransfer reaches the caller with newincomingcall still set.
                Me.newincomingcall.BlindTransfer("*69" & Me.defaultline.DialableAddress & Globalization.NbxHangUpTransferSuffix)
                Me.newincomingcall.Dispose()
                Me.newincomingcall = Nothing
                RaiseEvent OnCallDisconnect(False)

                Return (RetVal)
            End If
        End If


    End Function

    ''' <summary>
    ''' Only a change of call id counts. A call is registered as ringing unless it is the active
    ''' call or its caller ID number equals this line's own dialable address, and each qualifying
    ''' event overwrites newincomingcall.
    ''' </summary>
    Private Sub newincomingcallinventor(ByVal sender As Object, ByVal e As TapiCallInfoChangeEventArgs) Handles thePhone.TE_CALLINFOCHANGE

        If e.Cause = CALLINFOCHANGE_CAUSE.CallId Then
            If Not e.Call.Equals(phonecall) Then
                If Not e.Call.CallInfo(CALLINFO_STRING.CallerIDNumber) = Me.defaultline.DialableAddress Then
                    Me.newincomingcall = e.Call
                    Dim RedirectingNumber As String
                    Dim RedirectionNumber As String
                    Dim CalledNumber As String
                    Dim CallerNumber As String

                    ' All four numbers are read up front because the OnCall flag passed to
                    ' OnNewCall depends on how they compare.
                    RedirectingNumber = e.Call.CallInfo(CALLINFO_STRING.RedirectingIDNumber)
                    RedirectionNumber = e.Call.CallInfo(CALLINFO_STRING.RedirectionIDNumber)
                    CalledNumber = e.Call.CallInfo(CALLINFO_STRING.CalledIDNumber)
                    CallerNumber = e.Call.CallInfo(CALLINFO_STRING.CallerIDNumber)

                    ' When the redirecting number equals the caller number, the flag is True only
                    ' if the called and redirection numbers match. Otherwise it is True only when
                    ' the redirecting number equals NullString. Example: caller "4005",
                    ' redirecting "4005", called "4001", redirection "4002" gives False.
                    If RedirectingNumber = CallerNumber Then
                        If CalledNumber <> RedirectionNumber Then
                            RaiseEvent OnNewCall(CallerNumber, e.Call.CallInfo(CALLINFO_STRING.CallerIDName), False)
                        Else
                            RaiseEvent OnNewCall(CallerNumber, e.Call.CallInfo(CALLINFO_STRING.CallerIDName), True)
                        End If
                    Else
                        If RedirectingNumber <> Globalization.NullString Then
                            RaiseEvent OnNewCall(CallerNumber, e.Call.CallInfo(CALLINFO_STRING.CallerIDName), False)
                        Else
                            RaiseEvent OnNewCall(CallerNumber, e.Call.CallInfo(CALLINFO_STRING.CallerIDName), True)
                        End If
                    End If
                End If
            End If
        End If

    End Sub

    Private Sub MyPriv(ByVal sender As Object, ByVal e As TapiCallNotificationEventArgs) Handles thePhone.TE_CALLNOTIFICATION

        Dim eventcall As TCall
        Dim eventcallpriv As CALL_PRIVILEGE

        eventcall = e.Call
        eventcallpriv = eventcall.Privilege

    End Sub

    ''' <summary>
    ''' Keeps phonecall and newincomingcall in step with TAPI call states; the two known calls are
    ''' checked in that order.
    ''' </summary>
    Private Sub ClearCalled(ByVal sender As Object, ByVal e As TapiCallStateEventArgs) Handles thePhone.TE_CALLSTATE

        Dim eventcall As TCall
        eventcall = e.Call

        ' For the active call only Disconnected matters; every other state leaves it as it is.
        If eventcall.Equals(Me.phonecall) Then
            Select Case eventcall.CallState
                Case CALL_STATE.Disconnected
                    ' Covers disconnects this class did not start, such as the far end hanging up.
                    ' Calls dropped through HangUp, Answer or Dial were cleared beforehand and
                    ' never match here.
                    Me.phonecall = Nothing
                    RaiseEvent OnCallDisconnect(True)
                Case Else
                    Exit Sub
            End Select

        ElseIf eventcall.Equals(Me.newincomingcall) Then

            Select Case eventcall.CallState

                ' A ringing call reaching Connected becomes the active call. This is how Answer ends up
                ' with the call in phonecall.
                Case CALL_STATE.Connected
                    'Hey!  It is answered!!!
                    Me.phonecall = eventcall
                    Me.newincomingcall = Nothing
                    RaiseEvent OnCallAnswered()

                ' OnCallDisconnect(False) lets the caller tell an unanswered call apart from an
                ' ended active one.
                Case CALL_STATE.Disconnected 'Gave up on answering it...
                    Me.newincomingcall = Nothing
                    RaiseEvent OnCallDisconnect(False)

            End Select
        Else
            ' A call held in neither field that reaches Offering makes this handler block the
            ' event thread for 650 ms; no field changes.
            If eventcall.CallState = CALL_STATE.Offering Then
                Threading.Thread.Sleep(650)
            End If


        End If

    End Sub

    ''' <summary>
    ''' Transfers the call using a blind transfer
    ''' </summary>
    ''' <param name="TransferNumber">Number to transfer to</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Transfer(ByVal TransferNumber As String) As NBXPHONE_ERROR

        ' The default transfers the ringing call, not the active one.
        Return Transfer(TransferNumber, False)

    End Function

    ''' <summary>
    ''' Transfers the call using a blind transfer
    ''' </summary>
    ''' <param name="TransferNumber">Number to transfer to</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Transfer(ByVal TransferNumber As String, ByVal TransferPrimaryCaller As Boolean) As NBXPHONE_ERROR

        Dim RetVal As NBXPHONE_ERROR

        RetVal = NBXPHONE_ERROR.NBXPHONE_ERROR_OK


        ' True selects the active call.
        If TransferPrimaryCaller Then
            If Me.phonecall Is Nothing Then
                Return NBXPHONE_ERROR.NBXPHONE_ERROR_INVALIDCALLSPECIFIED
            Else
                Try
                    ' On success phonecall still holds the transferred call. It is cleared only if
                    ' ClearCalled later sees that call disconnect.
                    Me.phonecall.BlindTransfer(TransferNumber)
                    Return (NBXPHONE_ERROR.NBXPHONE_ERROR_OK)
                Catch
                    ' Any exception is reported through OnError with the target number and turned
                    ' into NBXPHONE_ERROR_CANNOTTRANSFER instead of propagating.
                    RaiseEvent OnError(NBXPHONE_ERROR.NBXPHONE_ERROR_CANNOTTRANSFER, TransferNumber)
                    RetVal = (NBXPHONE_ERROR.NBXPHONE_ERROR_CANNOTTRANSFER)
                    Return (RetVal)
                End Try
            End If
        Else
            If Me.newincomingcall Is Nothing Then
                Return NBXPHONE_ERROR.NBXPHONE_ERROR_INVALIDCALLSPECIFIED
            Else

                Try
                    ' As with the active call, newincomingcall stays set after a successful
                    ' transfer until ClearCalled sees the call connect or disconnect.
                    Me.newincomingcall.BlindTransfer(TransferNumber)
                Catch
                    RaiseEvent OnError(NBXPHONE_ERROR.NBXPHONE_ERROR_CANNOTTRANSFER, TransferNumber)
                    RetVal = (NBXPHONE_ERROR.NBXPHONE_ERROR_CANNOTTRANSFER)
                    Return (RetVal)
                End Try
                Return (NBXPHONE_ERROR.NBXPHONE_ERROR_OK)

            End If
        End If


    End Function

    ''' <summary>
    ''' Class Phone number translator
    ''' </summary>
    ''' <remarks></remarks>
    Public Class PhoneNumberTranslator

        ''' <summary>
        ''' Unknown is the starting value and means not classified yet: 7, 10 and 11 digit numbers
        ''' keep it until the registry rules settle them. DialAsIs skips the rules, and
        ''' International reads only the access values.
        ''' </summary>
        Public Enum PhoneNumberType
            International
            Local
            LongDistance
            DialAsIs
            Unknown
        End Enum

        ''' <summary>
        ''' Returns the number part of any string
        ''' </summary>
        ''' <param name="phonenumber"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetNumericOnly(ByVal phonenumber As String) As String

            ' Scans the trimmed input left to right with 1-based Mid$. It stops at the first
            ' character matching the Like pattern Globalization.NotNumeric and returns the digits
            ' collected so far, and skips characters that neither match nor pass IsNumeric. Empty
            ' input gives an empty result.
            Dim Index As Integer
            Dim CurrentChar As String
            Dim ConsecutiveDigits As StringBuilder

            ConsecutiveDigits = New StringBuilder
            phonenumber = Trim(phonenumber)
            Dim Length = phonenumber.Length
            Index = 1
            Do While Index <= Length
                CurrentChar = Mid$(phonenumber, Index, 1)
                ' The pattern test runs first, so a character matching it ends the scan even if
                ' IsNumeric would accept it.
                If CurrentChar Like Globalization.NotNumeric Then
                    Return (ConsecutiveDigits.ToString)
                ElseIf IsNumeric(CurrentChar) Then
                    ConsecutiveDigits.Append(CurrentChar)
                End If
                Index = Index + 1
            Loop


            Return ConsecutiveDigits.ToString

        End Function

        ''' <summary>
        ''' Translates the phone number
        ''' </summary>
        ''' <param name="PhoneNumberIn"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function TranslatePhoneNumber(ByVal PhoneNumberIn As String) As String

            ' Classifies the number by its digits, reads the portal's dialing rules under
            ' HKEY_LOCAL_MACHINE, then joins access codes, area code, prefix and base number
            ' according to the resulting type. Any exception shows a message and returns the plain
            ' digits.
            Dim aregistrykey As Microsoft.Win32.RegistryKey
            Dim cattwo As Integer
            Dim HuntCount As Integer
            Dim GetaKey As Microsoft.Win32.RegistryKey
            Dim Dialables() As String
            Dim NBXPortalBaseKey As Microsoft.Win32.RegistryKey
            Dim newe As System.Exception

            Dim NewAccessCode As String = Globalization.NullString
            Dim ThisAreaCode As String = Globalization.NullString
            Dim ThisPrefix As String = Globalization.NullString
            Dim ThisBaseNumber As String = Globalization.NullString
            Dim DialOut As String = Globalization.NullString
            Dim NumericPhoneNumber As String = Globalization.NullString
            Dim ThisNumberType As PhoneNumberType = PhoneNumberType.Unknown
            Dim newareacode As String = Globalization.NullString
            ' Base registry path. The name of the portal's own subkey is stored as a value under
            ' it.
            Dim NBXPhonePortalBaseRegKey As String = Globalization.NbxPhonePortalCat1
            Dim NBXPhonePortalBaseRegKey2 As String = Globalization.NullString
            Dim thisfar As String = Globalization.NullString
            Dim subregkey As String = Globalization.NullString
            Dim longdistanceaccess As String = Globalization.NullString
            Dim localaccess As String = Globalization.NullString
            Dim overrideprefix As String = Globalization.NullString
            Dim overridelongdistanceprefix As String = Globalization.NullString
            Dim internationalaccess As String = Globalization.NullString
            Dim CompareAreaCode As String = Globalization.NullString
            Dim IndexNumberFound As String = Globalization.NullString
            Dim TypeOfDialing As String = Globalization.NullString
            Dim AllDialables As String = Globalization.NullString

            Try


                NumericPhoneNumber = GetNumericOnly(PhoneNumberIn)


                ' Tests the first character of the raw input before any digit count, so a leading
                ' plus sign makes the number international whatever its length.
                If Left(PhoneNumberIn, 1) = Globalization.NumericPlusSign Then
                    ThisNumberType = PhoneNumberType.International
                    ThisBaseNumber = NumericPhoneNumber
                ElseIf NumericPhoneNumber.Length = 11 And Left(NumericPhoneNumber, 1) = Globalization.NumericOneString Then
                    ThisAreaCode = NumericPhoneNumber.Substring(1, 3)
                    ThisPrefix = NumericPhoneNumber.Substring(4, 3)
                    ThisBaseNumber = NumericPhoneNumber.Substring(7, 4)
                ElseIf NumericPhoneNumber.Length = 10 Then
                    ThisAreaCode = NumericPhoneNumber.Substring(0, 3)
                    ThisPrefix = NumericPhoneNumber.Substring(3, 3)
                    ThisBaseNumber = NumericPhoneNumber.Substring(6, 4)
                ElseIf NumericPhoneNumber.Length = 7 Then
                    ThisAreaCode = Globalization.NbxDialedPhoneNumberLocal
                    ThisPrefix = NumericPhoneNumber.Substring(0, 3)
                    ThisBaseNumber = NumericPhoneNumber.Substring(3, 4)
                Else
                    ThisNumberType = PhoneNumberType.DialAsIs
                    ThisBaseNumber = NumericPhoneNumber
                End If

                If ThisNumberType = PhoneNumberType.Unknown Or ThisNumberType = PhoneNumberType.International Then
                    ' The one-pass loop exists so that every Exit For, from a missing key or a
                    ' matched rule, jumps straight to building the dial string.
                    For cattwo = 1 To 1


                        ' Each missing step (base key, portal value, portal key) downgrades the
                        ' number to DialAsIs with a warning, so only its digits are dialed.
                        NBXPortalBaseKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(NBXPhonePortalBaseRegKey, False)
                        If NBXPortalBaseKey Is Nothing Then
                            ThisNumberType = PhoneNumberType.DialAsIs
                            ThisBaseNumber = NumericPhoneNumber
                            MsgBox(Globalization.NbxSubKeyBaseError, MsgBoxStyle.Exclamation, Globalization.NbxTitleError)
                            Exit For
                        End If

                        ' The portal key path is the base path, the separator and this value.
                        subregkey = CStr(NBXPortalBaseKey.GetValue(Globalization.PortalCodeString, Globalization.NullString))
                        NBXPhonePortalBaseRegKey2 = NBXPhonePortalBaseRegKey + Globalization.NbxRegKeySeparator + subregkey
                        If Not (NBXPortalBaseKey Is Nothing) Then
                            NBXPortalBaseKey.Close()
                            NBXPortalBaseKey = Nothing
                        End If

                        If subregkey = Globalization.NullString Then
                            ThisNumberType = PhoneNumberType.DialAsIs
                            ThisBaseNumber = NumericPhoneNumber
                            MsgBox(Globalization.NbxSubKeyBaseError, MsgBoxStyle.Exclamation, Globalization.NbxTitleError)
                            Exit For
                        End If

                        GetaKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(NBXPhonePortalBaseRegKey2, False)
                        If GetaKey Is Nothing Then
                            ThisNumberType = PhoneNumberType.DialAsIs
                            ThisBaseNumber = NumericPhoneNumber
                            MsgBox(Globalization.NbxSubKeyBaseError, MsgBoxStyle.Exclamation, Globalization.NbxTitleError)
                            Exit For
                        End If

                        ' Missing values fall back to NullString and then add nothing visible when
                        ' the dial string is joined.
                        longdistanceaccess = CStr(GetaKey.GetValue(Globalization.LongDistanceString, Globalization.NullString))
                        newareacode = CStr(GetaKey.GetValue(Globalization.NbxNewAreaCodeSub, Globalization.NullString))
                        localaccess = CStr(GetaKey.GetValue(Globalization.LocalString, Globalization.NullString))
                        overrideprefix = CStr(GetaKey.GetValue(Globalization.NbxOverridePrefixSub, Globalization.NullString))
                        overridelongdistanceprefix = CStr(GetaKey.GetValue(Globalization.DeluxeString, Globalization.NullString))
                        internationalaccess = CStr(GetaKey.GetValue(Globalization.InternationalString, Globalization.NullString))
                        GetaKey.Close()
                        GetaKey = Nothing

                        ' International numbers need only the access values; the rule walk applies
                        ' to domestic numbers.
                        If ThisNumberType = PhoneNumberType.International Then
                            Exit For
                        End If

                        'Walk through the dialing rule subkeys
                        HuntCount = 0
                        ' Rule subkeys are numbered from 0. The walk stops at the first missing
                        ' index, so rules after a gap are never read.
                        Do While HuntCount > -1

                            thisfar = NBXPhonePortalBaseRegKey2 + Globalization.EnumDialsRegKey + CStr(HuntCount)
                            aregistrykey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(thisfar, False)

                            If aregistrykey Is Nothing Then
                                Exit Do
                            End If

                            CompareAreaCode = CStr(aregistrykey.GetValue(Globalization.NbxAreaCodeValueName, Globalization.NullString))

                            IndexNumberFound = CStr(aregistrykey.GetValue(Globalization.NbxNewAreaCodeValueName, Globalization.NullString))

                            ' Dial strings are read as a multi-string value. A rule lacking this
                            ' value makes the cast or the For Each below fail, which lands in the
                            ' Catch.
                            Dialables = CType(aregistrykey.GetValue(Globalization.DialStringValueName, Globalization.NullString), String())

                            TypeOfDialing = CStr(aregistrykey.GetValue(Globalization.NbxTypeOfDialingValueName, Globalization.NullString))

                            ' Closed before matching, so no key stays open when a match leaves
                            ' through Exit For.
                            aregistrykey.Close()
                            aregistrykey = Nothing

                            ' AllDialables holds this rule's own dial strings only.
                            AllDialables = Globalization.NullString
                            For Each ds As String In Dialables
                                AllDialables = AllDialables & ds & " "

                            Next

                            ' A rule applies only when its area code equals the dialed one; for a
                            ' seven-digit number that is the local marker. The prefix-gated cases
                            ' (seven-digit, ten-digit, full-digit, long-distance prefix) apply
                            ' only when the prefix appears in this rule's joined list; otherwise the walk
                            ' moves to the next subkey. Cases that clear ThisAreaCode leave the
                            ' area code out of the dial string, and the ones that keep it dial it
                            ' in full.
                            If CompareAreaCode = ThisAreaCode Then
                                ' An Exit For inside this Select leaves the one-pass loop,
                                ' skipping both the long-distance test and the local default after
                                ' the walk.
                                Select Case IndexNumberFound
                                    Case Globalization.NbxSevenDigitsValue
                                        ' IndexOf looks for the prefix as a substring of the
                                        ' space-joined list. Example: dial strings "555" and "556"
                                        ' join to "555 556 ", and prefix "556" is found at index
                                        ' 4.
                                        If (AllDialables.IndexOf(ThisPrefix) > -1 And Not ThisPrefix = Globalization.NullString) = True Then
                                            NewAccessCode = Globalization.NullString
                                            ThisAreaCode = Globalization.NullString
                                            ThisNumberType = PhoneNumberType.Local
                                            Exit For
                                        End If

                                    Case Globalization.NumericOneString
                                        NewAccessCode = Globalization.NullString
                                        ThisAreaCode = Globalization.NullString
                                        ThisNumberType = PhoneNumberType.Local
                                        Exit For

                                    Case Globalization.NbxTenDigitString
                                        If (AllDialables.IndexOf(ThisPrefix) > -1 And Not ThisPrefix = Globalization.NullString) = True Then
                                            NewAccessCode = Globalization.NullString
                                            ThisNumberType = PhoneNumberType.Local
                                            Exit For
                                        End If

                                    Case Globalization.NbxElevenDigitString
                                        NewAccessCode = Globalization.NullString
                                        ThisNumberType = PhoneNumberType.Local
                                        Exit For

                                    Case Globalization.NbxFullDigitString
                                        If (AllDialables.IndexOf(ThisPrefix) > -1 And Not ThisPrefix = Globalization.NullString) = True Then
                                            ' TypeOfDialing becomes the access code, which is
                                            ' placed after localaccess when the string is built.
                                            NewAccessCode = TypeOfDialing
                                            ThisAreaCode = Globalization.NullString
                                            ThisNumberType = PhoneNumberType.Local
                                            Exit For
                                        End If

                                    Case Globalization.NbxLocalAccessString
                                        NewAccessCode = TypeOfDialing
                                        ThisAreaCode = Globalization.NullString
                                        ThisNumberType = PhoneNumberType.Local
                                        Exit For

                                    Case Globalization.NbxLongDistancePrefixString
                                        If (AllDialables.IndexOf(ThisPrefix) > -1 And Not ThisPrefix = Globalization.NullString) = True Then
                                            NewAccessCode = TypeOfDialing
                                            ThisNumberType = PhoneNumberType.LongDistance
                                            Exit For
                                        End If

                                    Case Globalization.NbxLongDistanceAccessString
                                        NewAccessCode = TypeOfDialing
                                        ThisNumberType = PhoneNumberType.LongDistance
                                        Exit For

                                End Select
                            End If

                            HuntCount = HuntCount + 1
                        Loop

                        ' Reached only when no rule matched. An area code that differs from the
                        ' portal's own (newareacode) and is not the local marker means long
                        ' distance. Example: newareacode "555" and "5561234567" give
                        ' overrideprefix, overridelongdistanceprefix, "556", "123" and "4567".
                        If ThisAreaCode <> newareacode AndAlso ThisAreaCode <> Globalization.NbxDialedPhoneNumberLocal Then
                            'Its Long Distance
                            NewAccessCode = overridelongdistanceprefix
                            ThisNumberType = PhoneNumberType.LongDistance
                            Exit For
                        End If

                        ' Otherwise the number is local and loses its area code. Example:
                        ' "5551234567" with newareacode "555" and no matching rule dials
                        ' localaccess, "123" and "4567".
                        ThisAreaCode = Globalization.NullString
                        NewAccessCode = Globalization.NullString
                        ThisNumberType = PhoneNumberType.Local

                    Next
                End If


                ' International dials overrideprefix, internationalaccess and all digits. Long
                ' distance starts with overrideprefix, local with localaccess, and both then add
                ' the chosen access code, area code, prefix and base number.
                Select Case ThisNumberType

                    Case PhoneNumberType.International

                        DialOut = overrideprefix + internationalaccess + NumericPhoneNumber
                        Exit Select
                    Case PhoneNumberType.LongDistance
                        DialOut = overrideprefix + NewAccessCode + ThisAreaCode + ThisPrefix + ThisBaseNumber
                        Exit Select
                    Case PhoneNumberType.Local
                        DialOut = localaccess + NewAccessCode + ThisAreaCode + ThisPrefix + ThisBaseNumber
                        Exit Select
                    ' Numbers that skipped the rules or lost their registry keys are dialed as
                    ' their digits only.
                    Case PhoneNumberType.DialAsIs, PhoneNumberType.Unknown
                        DialOut = NumericPhoneNumber
                        Exit Select
                    Case Else
                        DialOut = Globalization.NullString
                        Exit Select
                End Select
                Return (DialOut)

            Catch newe
                ' Any exception from classification, registry reads or the rule walk ends here.
                ' The message names this class and method through reflection and includes the
                ' exception text.
                MsgBox(Globalization.ExceptionText + System.Reflection.MethodBase.GetCurrentMethod.ReflectedType.Name + Globalization.InMethodText + System.Reflection.MethodBase.GetCurrentMethod.Name + Globalization.HasOccuredText + newe.ToString, MsgBoxStyle.Critical, Globalization.NbxTitleError)
                ' As when the rules are missing, the digits are dialed as they are.
                Return (NumericPhoneNumber)

            End Try


        End Function

    End Class

End Class

End Namespace
