Imports JulMar.Tapi3
Imports Microsoft.Win32
Imports SollaRio

''' <summary>
''' The phone line over the TAPI stand-in: line 1001 is this phone's. Dialing rules: portal
''' area code 617, local access 9, long distance 91, international 9011; rule 0 dials any
''' seven-digit number locally, rule 1 dials 617 numbers with prefix 456 as seven digits, rule 2
''' dials 555 numbers with prefix 123 as ten digits.
''' </summary>
<Collection("Windows")>
Public Class NbxPhoneTests
    Implements IDisposable

    Private Const Rules As String = "SOFTWARE\NBX\DialingRules"
    Private ReadOnly errors As New List(Of String)
    Private ReadOnly newCalls As New List(Of String)
    Private ReadOnly disconnects As New List(Of Boolean)
    Private answered As Integer

    Public Sub New()
        TTapi.Lines.Clear()
        TTapi.Lines.Add("NBX Line 1001", "1001")
        IO.File.Delete(Globalization.NbxFileName)
        ' PortalCode "1" names the subkey \1 that holds the access codes and the rules.
        Registry.LocalMachine.CreateSubKey(Rules).SetValue("PortalCode", "1")
        Dim portal As RegistryKey = Registry.LocalMachine.CreateSubKey(Rules & "\1")
        For Each value As String() In {({"AreaCode", "617"}), ({"Local", "9"}), ({"LongDistance", "91"}), ({"Deluxe", "91"}), ({"International", "9011"}), ({"OverridePrefix", ""})}
            portal.SetValue(value(0), value(1))
        Next
        ' Rule 0 has area "Local", type "1" and no prefixes, so seven-digit numbers are dialed
        ' with the local access code.
        AddRule(0, "Local", "1", {})
        ' Rule 1 has type "0": numbers in 617 with prefix 456 are dialed as seven digits.
        AddRule(1, "617", "0", {"456"})
        ' Rule 2 has type "2": numbers in 555 with prefix 123 are dialed as ten digits.
        AddRule(2, "555", "2", {"123"})
    End Sub

    Private Shared Sub AddRule(ByVal index As Integer, ByVal areaCode As String, ByVal rule As String, ByVal prefixes As String())
        Dim key As RegistryKey = Registry.LocalMachine.CreateSubKey(Rules & "\1\Rules\" & index)
        key.SetValue("AreaCode", areaCode)
        key.SetValue("Rule", rule)
        ' Prefixes is stored as a multi-string. A later test deletes this value to make reading
        ' the rules fail.
        key.SetValue("Prefixes", prefixes, RegistryValueKind.MultiString)
        key.SetValue("AccessCode", "")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' False means no error is thrown when the tree is already gone.
        Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\NBX", False)
        IO.File.Delete(Globalization.NbxFileName)
    End Sub

    Private Function OpenPhone() As NbxPhone
        Dim phone As New NbxPhone
        ' The code and text are joined as "name text", so asserts compare against the enum name
        ' followed by the number.
        AddHandler phone.OnError, Sub(code, text) errors.Add(code.ToString & " " & text)
        AddHandler phone.OnNewCall, Sub(number, name, own) newCalls.Add(number & "|" & name & "|" & own)
        AddHandler phone.OnCallDisconnect, Sub(primary) disconnects.Add(primary)
        AddHandler phone.OnCallAnswered, Sub() answered += 1
        Return phone
    End Function

    ''' <summary>
    ''' The line is looked up again on every use, so the property follows the current contents of
    ''' TTapi.Lines.
    ''' </summary>
    Private Shared ReadOnly Property Line As TAddress
        Get
            Return TTapi.Line("1001")
        End Get
    End Property

    ''' <summary>
    ''' Pumps messages until the line's owner has no events pending, so NbxPhone's handlers have run
    ''' before the asserts.
    ''' </summary>
    Private Shared Sub Settle()
        Assert.True(Dialogs.WaitUntil(Function() Not Line.Owner.EventsPending))
    End Sub

    <Fact>
    Public Sub OpensTheOneNbxLineAndRefusesWhenThereIsNone()
        ' With exactly one NBX line the phone opens it without asking. With only a non-NBX line,
        ' the constructor throws.
        OpenPhone()
        Assert.NotNull(Line)
        TTapi.Lines.Clear()
        TTapi.Lines.Add("Modem line", "2000")
        Assert.Equal("Unable to obtain NBX Portal.", Assert.Throws(Of Exception)(Function() New NbxPhone).Message)
    End Sub

    <Fact>
    Public Sub WithSeveralLinesTakesTheSavedChoiceOrAsksAndListsTheValidOnes()
        ' The saved file names 1002, so that line is taken without a dialog.
        TTapi.Lines.Add("NBX Line 1002", "1002")
        IO.File.WriteAllText(Globalization.NbxFileName, "1002")
        OpenPhone()
        Assert.NotNull(TTapi.Line("1002"))

        ' The saved choice 9999 matches no line, so the phone asks. The dialog lists the valid
        ' extensions separated by spaces, and the answer 1001 is written back to the file.
        IO.File.WriteAllText(Globalization.NbxFileName, "9999")
        Using dialogs As New Dialogs("1001")
            OpenPhone()
            Assert.Contains(dialogs.Seen, Function(text) text.Contains(Globalization.NbxPhoneChoicesString & "1001 1002"))
        End Using
        Assert.Equal("1001", IO.File.ReadAllText(Globalization.NbxFileName))
    End Sub

    <Fact>
    Public Sub DialTranslatesAndConnectsAndRefuses911AndABusyLine()
        Dim phone As NbxPhone = OpenPhone()
        ' "115-5555" has seven digits, so local access 9 is added, giving "91155555". That starts
        ' with 911, so the call is refused, the error carries the translated number and no call is
        ' placed.
        Assert.Equal(NbxPhone.NBXPHONE_ERROR.NBXPHONE_ERROR_WOULDHAVEDIALED911, phone.Dial("115-5555"))
        Assert.Equal({"NBXPHONE_ERROR_WOULDHAVEDIALED911 91155555"}, errors)
        Assert.Empty(Line.Calls)

        Assert.Equal(NbxPhone.NBXPHONE_ERROR.NBXPHONE_ERROR_OK, phone.Dial("555-1234"))
        Assert.Equal("95551234", Line.Calls(0).CallInfo(CALLINFO_STRING.CalledIDNumber))
        Settle()
        Assert.Equal(CALL_STATE.Connected, Line.Calls(0).CallState)
        Assert.True(phone.OnCall)

        ' While on a call, Dial refuses unless its second argument is True. With True, the first
        ' call ends and the disconnect event reports True.
        Assert.Equal(NbxPhone.NBXPHONE_ERROR.NBXPHONE_ERROR_WOULDDISCONNECTCURRENTCALL, phone.Dial("1002"))
        Assert.Equal(NbxPhone.NBXPHONE_ERROR.NBXPHONE_ERROR_OK, phone.Dial("1002", True))
        Assert.Equal("1002", Line.Calls(1).CallInfo(CALLINFO_STRING.CalledIDNumber))
        Settle()
        Assert.Equal(CALL_STATE.Disconnected, Line.Calls(0).CallState)
        Assert.Equal({True}, disconnects)
    End Sub

    <Fact>
    Public Sub IncomingCallerIdRaisesNewCallUnlessItIsThisLine()
        Dim phone As NbxPhone = OpenPhone()
        ' A call from 1001, this line itself, raises no NewCall. The call redirected from 2002
        ' reports False as its third argument, and the direct call reports True.
        Line.OfferCall("1001", "Myself")
        Line.OfferCall("6175550000", "Elsewhere", redirectingNumber:="2002")
        Line.OfferCall("5551234", "Pat Lee")
        Settle()
        Assert.Equal({"6175550000|Elsewhere|False", "5551234|Pat Lee|True"}, newCalls)
        Assert.True(phone.Ringing)
        Assert.False(phone.OnCall)
    End Sub

    <Fact>
    Public Sub AnswerHangUpAndTheFarEndFollowTheCallStates()
        Dim phone As NbxPhone = OpenPhone()
        ' Answer with no offered call gives INVALIDCALLSPECIFIED.
        Assert.Equal(NbxPhone.NBXPHONE_ERROR.NBXPHONE_ERROR_INVALIDCALLSPECIFIED, phone.Answer())
        Line.OfferCall("5551234", "Pat Lee")
        Settle()
        Assert.Equal(NbxPhone.NBXPHONE_ERROR.NBXPHONE_ERROR_OK, phone.Answer())
        Settle()
        Assert.Equal(1, answered)
        Assert.True(phone.OnCall)
        Assert.False(phone.Ringing)
        Assert.Equal("5551234", phone.CallerID)

        Line.OfferCall("5559999", "Second")
        Settle()
        ' A second call that arrives during a call is not answered unless Answer gets True. Then
        ' the first call ends and CallerID becomes the new caller.
        Assert.Equal(NbxPhone.NBXPHONE_ERROR.NBXPHONE_ERROR_WOULDDISCONNECTCURRENTCALL, phone.Answer())
        Assert.Equal(NbxPhone.NBXPHONE_ERROR.NBXPHONE_ERROR_OK, phone.Answer(True))
        Settle()
        Assert.Equal(CALL_STATE.Disconnected, Line.Calls(0).CallState)
        Assert.Equal("5559999", phone.CallerID)
        Assert.Equal(2, answered)
        Assert.False(phone.Ringing)

        Assert.Equal(NbxPhone.NBXPHONE_ERROR.NBXPHONE_ERROR_OK, phone.HangUp())
        Settle()
        Assert.Equal(CALL_STATE.Disconnected, Line.Calls(1).CallState)
        Assert.False(phone.OnCall)
        ' Across Answer(True) and HangUp, only one disconnect event is recorded, with True.
        Assert.Equal({True}, disconnects)

        Line.OfferCall("5550000", "Gives up")
        Settle()
        ' When the far end gives up while the call is ringing, Ringing clears and the disconnect
        ' event reports False.
        Line.Calls(2).HangUpFarEnd()
        Settle()
        Assert.False(phone.Ringing)
        Assert.False(disconnects.Last)
    End Sub

    <Fact>
    Public Sub HangUpFalseSendsTheRingingCallToVoicemailAndTransferReportsFailure()
        Dim phone As NbxPhone = OpenPhone()
        Line.OfferCall("5551234", "Pat Lee")
        Settle()
        ' HangUp(False) on a ringing call transfers it to "*69", then extension 1001, then the
        ' suffix, and reports a disconnect of False.
        Assert.Equal(NbxPhone.NBXPHONE_ERROR.NBXPHONE_ERROR_OK, phone.HangUp(False))
        Assert.Equal("*691001" & Globalization.NbxHangUpTransferSuffix, Line.Calls(0).TransferredTo)
        Assert.Equal({False}, disconnects)

        Line.OfferCall("5559999", "Second")
        Settle()
        ' A target that is not a number gives CANNOTTRANSFER and an error carrying that text. The
        ' test asserts that "2002" with True gives INVALIDCALLSPECIFIED.
        Assert.Equal(NbxPhone.NBXPHONE_ERROR.NBXPHONE_ERROR_CANNOTTRANSFER, phone.Transfer("front desk"))
        Assert.Equal({"NBXPHONE_ERROR_CANNOTTRANSFER front desk"}, errors)
        Assert.Equal(NbxPhone.NBXPHONE_ERROR.NBXPHONE_ERROR_OK, phone.Transfer("2002"))
        Assert.Equal("2002", Line.Calls(1).TransferredTo)
        Assert.Equal(NbxPhone.NBXPHONE_ERROR.NBXPHONE_ERROR_INVALIDCALLSPECIFIED, phone.Transfer("2002", True))
    End Sub

    <Theory>
    <InlineData("(555) 123-4567 x12", "5551234567")>
    <InlineData("+1-617-456-7890", "16174567890")>
    Public Sub GetNumericOnlyKeepsTheDigitsBeforeAnyLetter(ByVal text As String, ByVal digits As String)
        ' Non-digits are dropped up to the first letter: "(555) 123-4567 x12" gives 5551234567,
        ' and the "+" in "+1-617-456-7890" is dropped.
        Assert.Equal(digits, New NbxPhone.PhoneNumberTranslator().GetNumericOnly(text))
    End Sub

    ''' <summary>
    ''' Traced through the rules: seven digits get 9. 617 with 456 gives 9 plus seven digits, with
    ''' or without a leading 1. 555 with 123 gives 9 plus ten digits. 555 with 456, or 212, fits no
    ''' rule, so it gets 91 plus ten digits. A "+" number gets 9011. Five digits are dialed
    ''' unchanged.
    ''' </summary>
    <Theory>
    <InlineData("555-1234", "95551234")>
    <InlineData("(617) 456-7890", "94567890")>
    <InlineData("1 617 456 7890", "94567890")>
    <InlineData("(555) 123-4567", "95551234567")>
    <InlineData("(555) 456-7890", "915554567890")>
    <InlineData("(212) 555-0100", "912125550100")>
    <InlineData("+44 20 7946 0000", "9011442079460000")>
    <InlineData("12345", "12345")>
    Public Sub TranslatePhoneNumberFollowsTheDialingRules(ByVal number As String, ByVal dialed As String)
        Assert.Equal(dialed, New NbxPhone.PhoneNumberTranslator().TranslatePhoneNumber(number))
    End Sub

    <Fact>
    Public Sub WithoutDialingRulesTheDigitsAreDialedAsTheyAreAfterAMessage()
        ' With Prefixes gone, reading the rules fails: one NbxTitleError box appears and the bare
        ' digits 5551234 are dialed.
        Registry.LocalMachine.OpenSubKey(Rules & "\1\Rules\0", True).DeleteValue("Prefixes")
        Using dialogs As New Dialogs
            Assert.Equal(NbxPhone.NBXPHONE_ERROR.NBXPHONE_ERROR_OK, OpenPhone().Dial("555-1234"))
            Assert.Equal(Globalization.NbxTitleError, dialogs.Seen.Single.Split(":"c)(0))
        End Using
        Assert.Equal("5551234", Line.Calls.Single.CallInfo(CALLINFO_STRING.CalledIDNumber))
        ' With the whole tree deleted, the translator shows the NbxSubKeyBaseError message and
        ' returns the digits unchanged.
        Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\NBX", False)
        Using dialogs As New Dialogs
            Assert.Equal("5551234", New NbxPhone.PhoneNumberTranslator().TranslatePhoneNumber("555-1234"))
            Assert.Equal({Globalization.NbxTitleError & ": " & Globalization.NbxSubKeyBaseError}, dialogs.Seen)
        End Using
    End Sub
End Class
