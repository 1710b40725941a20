Imports SollaRio

''' <summary>
''' The phone switch's admin client against the switch stand-in, then the phone line over the
''' TAPI stand-in: a caller rings line 1001 and the call is answered.
''' </summary>
Public Module Example

    Public Sub Main()
        Dim phoneSwitch As New NbxSwitch.PhoneSwitch
        phoneSwitch.AccountCodes.Add(New NbxSwitch.AccountCode With {.Code = "1001", .Name = "Sales", .Description = "Sales calls", .IsPublic = True})
        phoneSwitch.Start()
        Dim nbx As New SerialSource(phoneSwitch.Address, phoneSwitch.BillingPassword, phoneSwitch.AdminPassword)
        Console.WriteLine("Switch " & nbx.Version & ", serial number " & nbx.GetSerial)
        If nbx.GetAccountCodes = SerialSource.NBXError.NBXERROR_OK Then Console.WriteLine("Account code 1001 is " & nbx.AccountCodes("1001").Name)
        phoneSwitch.Stop()

        Dim phone As New NbxPhone
        AddHandler phone.OnNewCall, Sub(number, name, ringsHere) Console.WriteLine("Call from " & name & " at " & number)
        AddHandler phone.OnCallAnswered, Sub() Console.WriteLine("Answered; on a call: " & phone.OnCall)
        JulMar.Tapi3.TTapi.Line("1001").OfferCall("5551234", "Pat Lee")
        Threading.Thread.Sleep(1000)
        Console.WriteLine("Answer: " & phone.Answer().ToString)
        Threading.Thread.Sleep(500)
    End Sub

End Module
