Imports System.Text.RegularExpressions
<Serializable()> Public Class TransferRule
    Private m_schedule As ScheduleItem
    Private m_from As String
    Private m_to As String

    Public Sub New()
        m_schedule = ScheduleItem.DefaultScheduleDisabled
        m_from = ""
        m_to = ""
    End Sub

    'This next line is added to supress an intellisense warning in this file.
    'from has the same name as the keyword From in VB.
#Disable Warning BC42309
    ''' <summary>
    ''' Assigns directly, so the setters' digit check is skipped here.
    ''' </summary>
    Public Sub New(ByVal From As String, ByVal CallTo As String, ByVal schedule As ScheduleItem)
        m_from = From
        m_to = CallTo
        m_schedule = schedule
    End Sub
#Enable Warning BC42309

    Public Property CallFrom() As String
        Get
            Return m_from
        End Get
        Set(value As String)
            ' Strip out non-digits: 
            Dim clean As String = Regex.Replace(value, "\D", "") ' (If it's pure digits, this should do nothing.)
            ' Only checks for a digit; the value is stored as typed, so "(555) 123" keeps its
            ' punctuation, while "abc" is ignored and the old number stays.
            If clean <> "" Then
                m_from = value
            End If
        End Set
    End Property

    Public Property CallTo() As String
        Get
            Return m_to
        End Get
        Set(value As String)
            ' Strip out non-digits: 
            Dim clean As String = Regex.Replace(value, "\D", "") ' (If it's pure digits, this should do nothing).
            ' Same rule as CallFrom: with no digit, the old number stays.
            If clean <> "" Then
                m_to = value
            End If
        End Set
    End Property

    Public Property Schedule() As ScheduleItem
        Get
            Return m_schedule
        End Get
        Set(value As ScheduleItem)
            m_schedule = value
        End Set
    End Property

End Class
