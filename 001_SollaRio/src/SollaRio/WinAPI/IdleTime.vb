Imports System.Runtime.InteropServices

Namespace SollaRio.WinAPI

    ''' <summary>
    ''' Watches the user's last keyboard or mouse input: OnIdleTimer is raised once the user has
    ''' been idle for the given time, OnNoLongerIdle when input comes back after that.
    ''' </summary>
    Public Class IdleTime

        Public Event OnIdleTimer()
        Public Event OnNoLongerIdle()

        <StructLayout(LayoutKind.Sequential)>
        Private Structure LASTINPUTINFO
            Public cbSize As Integer
            Public dwTime As Integer
        End Structure

        Private Declare Function GetLastInputInfo Lib "user32" (ByRef plii As LASTINPUTINFO) As Boolean

        Private ReadOnly m_IdleMilliseconds As Integer
        Private m_Idle As Boolean
        Private WithEvents checkTimer As New Timer With {.Interval = 1000}

        Public Sub New(ByVal seconds As Integer)
            m_IdleMilliseconds = seconds * 1000
            checkTimer.Start()
        End Sub

        Private Sub checkTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles checkTimer.Tick
            Dim info As New LASTINPUTINFO With {.cbSize = Marshal.SizeOf(GetType(LASTINPUTINFO))}
            If Not GetLastInputInfo(info) Then Return
            Dim idleFor As Integer = Environment.TickCount - info.dwTime
            If Not m_Idle AndAlso idleFor >= m_IdleMilliseconds Then
                m_Idle = True
                RaiseEvent OnIdleTimer()
            ElseIf m_Idle AndAlso idleFor < m_IdleMilliseconds Then
                m_Idle = False
                RaiseEvent OnNoLongerIdle()
            End If
        End Sub

    End Class

End Namespace
