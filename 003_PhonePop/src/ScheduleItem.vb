Imports System.Threading.Thread
''' <summary>
''' A named daily window between a start time and a stop time.
''' </summary>
<Serializable()> _
Public Class ScheduleItem

    Public Sub New()
        MyBase.New()

        m_name = "<none>"
        m_begin = Now
        m_end = Now
    End Sub

    Public Sub New(ByVal startTime As String, ByVal stopTime As String, ByVal scheduleName As String)
        MyBase.New()

        'sets start and stop with proper values
        m_begin = Date.Parse(startTime)
        m_end = Date.Parse(stopTime)

        Name() = scheduleName
    End Sub

    Public Function IsActive(ByVal isAway As Boolean) As Boolean
        ' An "Away" schedule is active exactly when isAway is set, and a "Disabled" one never is,
        ' whatever their times.
        If m_name = "Away" Then Return isAway
        If m_name = "Disabled" Then Return False
        Dim currentTime As TimeSpan
        ' Only times of day are compared, whatever day the start and stop were parsed on; going
        ' through the short time string drops the seconds.
        currentTime = Date.Parse(Now.ToShortTimeString()).TimeOfDay
        ' Example: 10:00pm to 6:00am is active at 11:00pm and at 5:00am, and inactive at noon.
        If m_begin.TimeOfDay > m_end.TimeOfDay Then 'start date later in day than stop time ie: so start day then present isn't same day as it started
            If (TimeSpan.Compare(currentTime, m_begin.TimeOfDay) < 0 And TimeSpan.Compare(currentTime, m_end.TimeOfDay) > 0) = True Then 'if before start time and after end time
                Return False
            Else
                Return True
            End If

        Else
            ' Both ends are inclusive: 9:00am to 5:00pm is active at 9:00am and at 5:00pm.
            If (TimeSpan.Compare(currentTime, m_begin.TimeOfDay) < 0 Or TimeSpan.Compare(currentTime, m_end.TimeOfDay) > 0) = True Then 'if before start time or after end time
                Return False
            Else
                Return True
            End If

        End If
    End Function

    Public Property Name()
        Get
            Return m_name
        End Get
        Set(ByVal Value)
            ' An empty name is ignored and the previous one is kept.
            If Value <> "" Then m_name = Value
        End Set
    End Property

    Public Property StartTime() As String
        Get
            Return m_begin.ToShortTimeString
        End Get
        Set(ByVal Value As String)
            Dim chkDateStr As String
            chkDateStr = Value.ToLower
            ' Shorthand such as "5p" or "9a" gets its "m" added before parsing; Date.Parse throws
            ' on text it cannot read.
            If chkDateStr.EndsWith("p") Then
                Value &= "m"
            End If

            If chkDateStr.EndsWith("a") Then
                Value &= "m"
            End If
            m_begin = Date.Parse(Value)
        End Set
    End Property

    Public Property StopTime() As String
        Get
            Return m_end.ToShortTimeString
        End Get
        Set(ByVal Value As String)
            Dim chkDateStr As String
            chkDateStr = Value.ToLower
            If chkDateStr.EndsWith("p") Then
                Value &= "m"
            End If

            If chkDateStr.EndsWith("a") Then
                Value &= "m"
            End If

            m_end = Date.Parse(Value)
        End Set
    End Property

    Public Shared Function DefaultScheduleDisabled() As ScheduleItem
        Return New ScheduleItem("2:00pm", "1:59pm", "Disabled")
    End Function

    Public Shared Function DefaultScheduleAlways() As ScheduleItem
        ' Inclusive bounds from midnight to 11:59pm cover every minute of the day.
        Return New ScheduleItem("12:00am", "11:59pm", "Always")
    End Function
    Public Shared Function DefaultScheduleAway() As ScheduleItem
        Return New ScheduleItem("2:00pm", "1:59pm", "Away")
    End Function
    Private m_begin As Date = Nothing
    Private m_end As Date = Nothing
    Private m_name As String
End Class
