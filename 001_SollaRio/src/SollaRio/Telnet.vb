Imports System.Net.Sockets

Namespace SollaRio

    ''' <summary>
    ''' A plain TCP line client for prompt-driven servers: the NBX voicemail port and IMAP.
    ''' Received text collects in a buffer; each wait takes the buffer up to a marker (a prompt
    ''' or a reply tag), and what came before the marker becomes Response.
    ''' </summary>
    Public Class Telnet

        ''' <summary>Raised as data arrives, with the bytes received on this connection so far.</summary>
        Public Event progress(ByVal bytesReceived As Long)

        Private Const DefaultTimeout As Integer = 5000
        ''' <summary>How long SkipPrompts waits for more text after a prompt.</summary>
        Private Const QuietTime As Integer = 300

        Private ReadOnly m_Host As String
        Private ReadOnly m_Port As Integer
        Private ReadOnly m_EndLines As Boolean
        Private m_Client As TcpClient
        Private m_Pending As String = String.Empty
        Private m_Received As Long
        Private m_Response As String = String.Empty
        Private m_TimedOut As Boolean

        ''' <summary>
        ''' When True, a wait drops each prompt it reaches and goes on collecting while more text
        ''' follows, so that prompts answering extra line ends do not cut a reply short.
        ''' </summary>
        Public Property SkipPrompts As Boolean

        ''' <param name="endLines">True to end every Transmit with a line end.</param>
        Public Sub New(ByVal host As String, ByVal port As Integer, ByVal endLines As Boolean)
            m_Host = host
            m_Port = port
            m_EndLines = endLines
        End Sub

        ''' <summary>The text that the last wait received before its marker.</summary>
        Public ReadOnly Property Response As String
            Get
                Return m_Response
            End Get
        End Property

        ''' <summary>True when the last wait ended without its marker.</summary>
        Public ReadOnly Property TimedOut As Boolean
            Get
                Return m_TimedOut
            End Get
        End Property

        ''' <summary>Connects, unless already connected. False when the server cannot be reached.</summary>
        Public Function Connect() As Boolean
            If m_Client IsNot Nothing AndAlso m_Client.Connected Then Return True
            Try
                m_Client = New TcpClient
                Return m_Client.ConnectAsync(m_Host, m_Port).Wait(DefaultTimeout)
            Catch
                Return False
            End Try
        End Function

        Public Sub Transmit(ByVal text As String)
            Send(If(m_EndLines, text & vbCrLf, text))
        End Sub

        ''' <summary>Waits for the prompt, then sends the text and a line end. False when no prompt came.</summary>
        Public Function TransmitCRLF(ByVal prompt As String, ByVal text As String) As Boolean
            If Not WaitFor(prompt, False) Then Return False
            Send(text & vbCrLf)
            Return True
        End Function

        ''' <summary>Sends one command line.</summary>
        Public Sub Exec(ByVal command As String)
            Send(command & vbCrLf)
        End Sub

        Public Function WaitFor(ByVal marker As String, ByVal caseSensitive As Boolean) As Boolean
            Return Wait(marker, caseSensitive, DefaultTimeout)
        End Function

        ''' <param name="timeout">Milliseconds; 0 for the default.</param>
        Public Function WaitFor(ByVal timeout As Integer, ByVal marker As String) As Boolean
            Return Wait(marker, False, If(timeout > 0, timeout, DefaultTimeout))
        End Function

        ''' <summary>Waits for the marker and returns the listing that came before it.</summary>
        Public Function GetDir(ByVal marker As String, ByVal caseSensitive As Boolean) As String
            Wait(marker, caseSensitive, DefaultTimeout)
            Return m_Response
        End Function

        ''' <summary>The line (or lines) that the last wait received before its marker.</summary>
        Public Function ReceiveLine() As String
            Return m_Response
        End Function

        ''' <summary>Waits for the server's word, then sends the login line; True when the word came.</summary>
        Public Function Login(ByVal expect As String, ByVal send As String) As Boolean
            Dim seen As Boolean = WaitFor(expect, False)
            Exec(send)
            Return seen
        End Function

        ''' <summary>Like Login, but sends nothing when the server's word does not come.</summary>
        Public Function CheckLogin(ByVal expect As String, ByVal send As String) As Boolean
            Return TransmitCRLF(expect, send)
        End Function

        Private Sub Send(ByVal text As String)
            Dim bytes As Byte() = System.Text.Encoding.ASCII.GetBytes(text)
            m_Client.GetStream.Write(bytes, 0, bytes.Length)
        End Sub

        Private Function Wait(ByVal marker As String, ByVal caseSensitive As Boolean, ByVal timeout As Integer) As Boolean
            Dim comparison As StringComparison = If(caseSensitive, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)
            Dim deadline As Date = Now.AddMilliseconds(timeout)
            Dim collected As String = String.Empty
            Dim found As Boolean = False
            Do
                Dim at As Integer = m_Pending.IndexOf(marker, comparison)
                If at >= 0 Then
                    collected &= m_Pending.Substring(0, at)
                    m_Pending = m_Pending.Substring(at + marker.Length)
                    found = True
                    If Not SkipPrompts Then Exit Do
                ElseIf Not Receive(If(found, QuietTime, CInt((deadline - Now).TotalMilliseconds))) Then
                    Exit Do
                End If
            Loop
            If Not found Then
                collected &= m_Pending
                m_Pending = String.Empty
            End If
            m_TimedOut = Not found
            m_Response = collected
            Return found
        End Function

        ''' <summary>Adds what arrives within the time to the buffer; False when nothing came.</summary>
        Private Function Receive(ByVal milliseconds As Integer) As Boolean
            If m_Client Is Nothing OrElse Not m_Client.Connected OrElse milliseconds <= 0 Then Return False
            If Not m_Client.Client.Poll(milliseconds * 1000, SelectMode.SelectRead) Then Return False
            Dim chunk(4095) As Byte
            Dim count As Integer = m_Client.Client.Receive(chunk)
            If count = 0 Then Return False
            m_Pending &= System.Text.Encoding.ASCII.GetString(chunk, 0, count)
            m_Received += count
            RaiseEvent progress(m_Received)
            Return True
        End Function

    End Class

End Namespace
