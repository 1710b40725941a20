Namespace SollaRio

    ''' <summary>
    ''' The names, registry paths and messages NbxPhone uses for the phone line and its dialing
    ''' rules.
    ''' </summary>
    ''' <remarks>
    ''' Dialing rules live under HKEY_LOCAL_MACHINE\SOFTWARE\NBX\DialingRules. Its PortalCode value
    ''' names the subkey that holds the access codes (Local, LongDistance, International, Deluxe,
    ''' OverridePrefix) and the portal's own AreaCode; that subkey's Rules\0, Rules\1, ... each
    ''' hold one rule: AreaCode (or Local for seven-digit numbers), Rule (one of the rule types
    ''' below), Prefixes (a multi-string of the prefixes it covers) and AccessCode.
    ''' </remarks>
    Public NotInheritable Class Globalization

        Public Const NullString As String = ""
        ''' <summary>A Like pattern: the first letter ends the number, as in "555-1234 x12".</summary>
        Public Const NotNumeric As String = "[A-Za-z]"
        Public Const NumericPlusSign As String = "+"
        Public Const NumericOneString As String = "1"

        ' The phone line
        Public Const RegexMatchNBX As String = "NBX"
        Public Const NbxFileName As String = "nbxline.txt"
        Public Const NbxChooseOneString As String = "More than one NBX line was found. Type the extension of the line to use:"
        Public Const NbxPhoneUseTapiPhoneAddressDialog As String = "Choose the NBX line"
        Public Const NbxPhoneChoicesString As String = "That is not one of the NBX lines. Choose one of: "
        Public Const NbxPhoneWhichOneString As String = "Which NBX line?"
        Public Const NbxHangUpTransferSuffix As String = "#"

        ' Registry keys and value names of the dialing rules
        Public Const NbxPhonePortalCat1 As String = "SOFTWARE\NBX\DialingRules"
        Public Const NbxRegKeySeparator As String = "\"
        Public Const PortalCodeString As String = "PortalCode"
        Public Const LocalString As String = "Local"
        Public Const LongDistanceString As String = "LongDistance"
        Public Const InternationalString As String = "International"
        Public Const DeluxeString As String = "Deluxe"
        Public Const NbxOverridePrefixSub As String = "OverridePrefix"
        Public Const NbxNewAreaCodeSub As String = "AreaCode"
        Public Const EnumDialsRegKey As String = "\Rules\"
        Public Const NbxAreaCodeValueName As String = "AreaCode"
        Public Const NbxNewAreaCodeValueName As String = "Rule"
        Public Const DialStringValueName As String = "Prefixes"
        Public Const NbxTypeOfDialingValueName As String = "AccessCode"
        ''' <summary>The area code a seven-digit number is given, and that a rule for it holds.</summary>
        Public Const NbxDialedPhoneNumberLocal As String = "Local"

        ' Rule types (NumericOneString, "1", is the seven-digit rule for a whole area)
        Public Const NbxSevenDigitsValue As String = "0"
        Public Const NbxTenDigitString As String = "2"
        Public Const NbxElevenDigitString As String = "3"
        Public Const NbxFullDigitString As String = "4"
        Public Const NbxLocalAccessString As String = "5"
        Public Const NbxLongDistancePrefixString As String = "6"
        Public Const NbxLongDistanceAccessString As String = "7"

        ' Messages
        Public Const NbxTitleError As String = "NBX Phone Error"
        Public Const NbxSubKeyBaseError As String = "The dialing rules could not be read from the registry, so the number is dialed as it is."
        Public Const ExceptionText As String = "An exception in "
        Public Const InMethodText As String = ", method "
        Public Const HasOccuredText As String = ", has occurred: "

    End Class

End Namespace
