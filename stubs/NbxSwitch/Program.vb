Namespace NbxSwitch

    ''' <summary>Runs the switch stand-in with a little data to try things on, until Enter is pressed.</summary>
    Public Module Program

        Public Sub Main(ByVal args As String())
            Dim phoneSwitch As New PhoneSwitch
            If args.Length > 0 Then phoneSwitch.Address = args(0)
            phoneSwitch.AccountCodes.Add(New AccountCode With {.Code = "1001", .Name = "Sales", .Description = "Sales calls", .IsPublic = True})
            phoneSwitch.Users.Add(New User With {.Extension = "1001", .DeviceName = "Phone 1001", .FirstName = "Pat", .LastName = "Lee"})
            phoneSwitch.SpeedDials(0) = New SpeedDial With {.Number = "5551234", .AccountCode = "", .Comment = "Front desk"}
            Dim box As New Mailbox With {.Password = "1234"}
            box.Messages.Add(Text.Encoding.ASCII.GetBytes("RIFF....WAVEfmt "))
            phoneSwitch.Mailboxes.Add(1001, box)
            phoneSwitch.Start()
            Console.WriteLine("NBX switch stand-in at " & phoneSwitch.Address & " (admin pages on port 80, voicemail on 143). Enter stops it.")
            Console.ReadLine()
            phoneSwitch.Stop()
        End Sub

    End Module

End Namespace
