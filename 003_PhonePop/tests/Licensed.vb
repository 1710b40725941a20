Imports JulMar.Tapi3
Imports Microsoft.Win32
Imports PhonePop.My

''' <summary>
''' Begins behind PhonePop's licence check, which stays in force: MainForm, the program's own
''' default instance, gets what the licensed branch of Form1_Load hands it (the phone line,
''' drag-and-drop, Outlook's contacts) over the stand-ins. The dialing rules dial seven and ten
''' digits as they are; Outlook's items are saved in a folder of the test's own.
''' </summary>
Public Class Licensed
    Implements IDisposable

    Public ReadOnly Form As MainForm
    Public ReadOnly Line As TAddress
    Public ReadOnly Items As String = IO.Path.Combine(IO.Path.GetTempPath, "outlook" & Guid.NewGuid.ToString("N"))

    Public Sub New()
        Environment.SetEnvironmentVariable("OUTLOOK_STANDIN_DIR", Items)
        TTapi.Lines.Clear()
        TTapi.Lines.Add("NBX Line 1001", "1001")
        Registry.LocalMachine.CreateSubKey("SOFTWARE\NBX\DialingRules").SetValue("PortalCode", "1")
        Registry.LocalMachine.CreateSubKey("SOFTWARE\NBX\DialingRules\1").SetValue("AreaCode", "000")
        For Each name As String In {"Schedules.dat", "TransferRules.dat", "debuglog.txt"}
            IO.File.Delete(name)
        Next
        MySettings.Default.Reset()
        Form = MyProject.Forms.MainForm
        ' The window is shown once as at the start, with the licensed branch below in place of
        ' Form1_Load, which would stop at the licence check.
        GetType(Form).GetEvent("Load").RemoveEventHandler(Form, [Delegate].CreateDelegate(GetType(EventHandler), Form, "Form1_Load"))
        Form.Show()
        Form.LoadData()
        Dim outlook As New Outlook.ApplicationClass
        Member("oApp") = outlook
        Member("oNS") = outlook.GetNamespace("MAPI")
        Member("cContacts") = Member("oNS").GetDefaultFolder(Global.Outlook.OlDefaultFolders.olFolderContacts)
        Member("oItems") = Member("cContacts").Items
        Member("dropHandler") = New BITDRAGDROPLib.DragDropCom
        Member("thePhone") = New SollaRio.NbxPhone
        Handle("DrawNotificationIcon", MainForm.ICONSTATE.ICONSTATE_GREEN)
        Member("RingAnimate").Interval = 50
        Member("dropHandler").RegisterDragDropWnd()
        Form.ShowInTaskbar = False
        Form.Hide()
        Line = TTapi.Line("1001")
    End Sub

    ''' <summary>A private field or property of MainForm.</summary>
    Public Property Member(ByVal name As String) As Object
        Get
            Dim field As FieldInfo = GetType(MainForm).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance)
            Return If(field IsNot Nothing, field.GetValue(Form), GetType(MainForm).GetProperty(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Form))
        End Get
        Set(ByVal value As Object)
            Dim field As FieldInfo = GetType(MainForm).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance)
            If field IsNot Nothing Then field.SetValue(Form, value) Else GetType(MainForm).GetProperty(name, BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(Form, value)
        End Set
    End Property

    ''' <summary>Runs one of MainForm's private handlers, as its event would.</summary>
    Public Sub Handle(ByVal handler As String, ParamArray ByVal args As Object())
        GetType(MainForm).GetMethod(handler, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Form, If(args.Length = 0, {Form, EventArgs.Empty}, args))
    End Sub

    ''' <summary>Waits until the phone line's events are handled and the form has caught up.</summary>
    Public Sub Settle()
        Assert.True(Dialogs.WaitUntil(Function() Not Line.Owner.EventsPending))
        Application.DoEvents()
    End Sub

    ''' <summary>The far end calls this line; returns once the form has handled it.</summary>
    Public Function Ring(Optional ByVal number As String = "5551234567", Optional ByVal name As String = "LEE PAT", Optional ByVal redirectedFrom As String = "") As TCall
        Dim theCall As TCall = Line.OfferCall(number, name, redirectedFrom)
        Settle()
        Return theCall
    End Function

    Public ReadOnly Property IdleState As MainForm.ICONSTATE
        Get
            Return CType(Member("idleState"), MainForm.ICONSTATE)
        End Get
    End Property

    Public ReadOnly Property Popup As SollaRio.PopupNotifier
        Get
            Return CType(Member("pop"), SollaRio.PopupNotifier)
        End Get
    End Property

    ''' <summary>The window PopupNotifier shows, or Nothing.</summary>
    Public Shared ReadOnly Property PopupWindow As Form
        Get
            Return Application.OpenForms.Cast(Of Form).LastOrDefault(Function(f) f.GetType Is GetType(Form) AndAlso f.FormBorderStyle = FormBorderStyle.None)
        End Get
    End Property

    ''' <summary>The title and text of the last balloon the tray icon showed.</summary>
    Public Shared Function Balloon() As String()
        Dim shown As Form = Application.OpenForms.Cast(Of Form).Last(Function(f) f.GetType.Name = "BalloonWindow")
        Return {CStr(shown.GetType.GetProperty("Title").GetValue(shown)), shown.Text}
    End Function

    Public Shared Sub Click(ByVal control As Control)
        GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(control, {EventArgs.Empty})
    End Sub

    Public Shared Function Saved(Of T As Outlook.OutlookItem)() As List(Of T)
        Return Outlook.OutlookItem.LoadAll(Of T)()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Form.NotifyIcon1.Visible = False
        Form.Dispose()
        For Each window As Form In Application.OpenForms.Cast(Of Form).Where(Function(f) f.GetType.Name <> "BalloonWindow").ToList
            ' An Outlook item's window runs on a thread of its own.
            If window.InvokeRequired Then window.BeginInvoke(New MethodInvoker(AddressOf window.Close)).AsyncWaitHandle.WaitOne(5000) Else window.Dispose()
        Next
        Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\NBX", False)
        If IO.Directory.Exists(Items) Then IO.Directory.Delete(Items, True)
    End Sub
End Class
