' Implements a POP3 mail client over TCP, optionally wrapped in TLS. OpenInbox connects, checks
' the server greeting and logs in with USER and PASS; after that, MessageCount, NextEmail,
' DeleteEmail and CloseConnection all share the same stream. NextEmail picks a message number,
' confirms it with LIST and then builds a nested message object, which immediately sends RETR (or
' TOP n 0 for headers only) and reads the dot-terminated reply. DeleteEmail acts on whichever
' message NextEmail last selected, so the two must be called in that order.
Imports LibLorbeto
Imports LibLorbetoWin.Globals

Namespace Pop3SSL
Public Class clsPOP3WithSSL
  ''' <summary>
  ''' Overwritten with the socket's receive buffer size once GetClientSocket has connected.
  ''' </summary>
  Dim MAX_BUFFER As Integer = 1024

  ''' <summary>
  ''' Holds the login and connection settings that the outer class passes in when it is constructed.
  ''' </summary>
  Private Class clsPop3Credential
    Private m_user As String
    Private m_pass As String
    Private m_server As String
    Private m_port As Integer
    Private mvarSSL As Boolean
    Private m_sendStrings() As String = {"user", "pass"}
    Public ReadOnly Property SendStrings As String()
      Get
        Return m_sendStrings
      End Get
    End Property
    Public Property User As String
      Get
        User = m_user
      End Get
      Set(value As String)
        m_user = value
      End Set
    End Property

    Public Property Pass As String
      Get
        Pass = m_pass
      End Get
      Set(value As String)
        m_pass = value
      End Set
    End Property

    Public Property Server As String
      Get
        Server = m_server
      End Get
      Set(value As String)
        m_server = value
      End Set
    End Property

    Public Property Port As Integer
      Get
        Port = m_port
      End Get
      Set(value As Integer)
        m_port = value
      End Set
    End Property

    Public Property SSL As Boolean
      Get
        SSL = mvarSSL
      End Get
      Set(value As Boolean)
        mvarSSL = value
      End Set
    End Property

    Public Sub New(User As String, Pass As String, Server As String, Port As String, SSL As Boolean)
      m_user = User
      m_pass = Pass
      m_server = Server
      m_port = Port
      mvarSSL = SSL
    End Sub

    Public Sub New()
      m_user = ""
      m_pass = ""
      m_server = ""
      m_port = 0
      mvarSSL = False
    End Sub
  End Class

  ''' <summary>
  ''' Fetches one message during construction, so its content and size are ready as soon as New
  ''' returns.
  ''' </summary>
  Public Class clsPop3MessageDataWithSSL
    Private m_client As IO.Stream
    Private Reader As IO.StreamReader
    Private mvarHeaderOnly As Boolean
    Private m_manualEvent As New Threading.ManualResetEvent(False)
    Private m_messageSize As Long = 0
    Private m_inboxPosition As Long = 0
    Private mvarContent As String = ""

    Private LastResponse As String = ""

    Private Sub Send(Data As String)
      Try
        Dim r() As Byte = System.Text.Encoding.ASCII.GetBytes(Data & vbCrLf)
        m_client.Write(r, 0, r.Length)
      Catch ex As Exception
        Throw New Exception(ex.ToString)
      End Try
    End Sub

    ''' <summary>
    ''' TOP n 0 asks the server for the headers only, with no body lines. After reading, the
    ''' trailing ".\r\n" is cut off: a reply ending "body\r\n.\r\n" becomes "body\r\n". The leading
    ''' "+OK" status line stays in the content.
    ''' </summary>
    Private Sub ReadEmail()
      If mvarHeaderOnly Then
        Send("top " & m_inboxPosition & " 0")
      Else
        Send("retr " & m_inboxPosition)
      End If
      mvarContent = GetMultiLineResponse()
      If mvarContent.EndsWith(vbCrLf & "." & vbCrLf) Then
        mvarContent = mvarContent.Substring(0, mvarContent.Length - 3)
      End If
    End Sub

    Public Sub New(ByVal MsgNum As Long, ByVal MsgLen As Long, ByVal Client As IO.Stream, ByVal HeaderOnly As Boolean, ByVal Buffersize As Integer)
      m_inboxPosition = MsgNum
      m_messageSize = MsgLen
      m_client = Client
      mvarHeaderOnly = HeaderOnly
      ' This reader is separate from the outer class's reader, although both read the same stream.
      Reader = New IO.StreamReader(Client, System.Text.Encoding.ASCII)
      ReadEmail()
    End Sub

    Public Overrides Function ToString() As String
      Return mvarContent
    End Function

    Public ReadOnly Property Size As Long
      Get
        Size = m_messageSize
      End Get
    End Property

    ''' <summary>
    ''' Reads one line of a multi-line reply. It returns False on the lone "." terminator and leaves
    ''' Response set to ".", which lets the caller append it. Dot-stuffing is undone, so a received
    ''' ".." becomes ".". A reader that returns Nothing (end of stream) raises an exception instead.
    ''' </summary>
    Private Function ProcessMultiLineResponse(ByRef Response As String) As Boolean
      Response = Reader.ReadLine()
      If Response Is Nothing Then
        Throw New Exception("Pop3 mail server has not responded. Maybe the connection timed out?")
      End If
      If Response.StartsWith(".") Then
        If Response = "." Then
          Return False
        Else
          Response = Response.Substring(1)
        End If
      End If
      Return True
    End Function

    ''' <summary>
    ''' If the status line is not "+OK", only that line (for example an "-ERR" reply) is returned,
    ''' and no body is read.
    ''' </summary>
    Private Function GetMultiLineResponse() As String
      Dim sb As New System.Text.StringBuilder

      LastResponse = Reader.ReadLine

      sb.Append(LastResponse & vbCrLf)

      If LastResponse.StartsWith("+OK") Then
        While ProcessMultiLineResponse(LastResponse)
          sb.Append(LastResponse & vbCrLf)
        End While
        sb.Append(LastResponse & vbCrLf)
      End If
      Return sb.ToString
    End Function
  End Class

  ''' <summary>
  ''' Raised by DeleteAllEmail with the 1-based number of each deleted message.
  ''' </summary>
  Public Event Progress(strDetails As String, Counter As Integer)


  Private m_credential As clsPop3Credential

  Private m_inboxPosition As Long = 0
  ''' <summary>
  ''' A value of -1 means no direct request is pending; otherwise NextEmail uses this value plus one
  ''' as the next index.
  ''' </summary>
  Private m_directPosition As Long = -1

  Private TCP1 As System.Net.Sockets.TcpClient = Nothing
  Private m_socket As IO.Stream = Nothing
  Private Reader As IO.StreamReader = Nothing

  ''' <summary>
  ''' Dereferences the current message object, which NextEmail clears first and leaves empty when it
  ''' fails.
  ''' </summary>
  Public ReadOnly Property MessageData As String
    Get
      MessageData = mvarMessageData.ToString
    End Get
  End Property

  Public ReadOnly Property MessageSize As Long
    Get
      MessageSize = mvarMessageData.Size
    End Get
  End Property

  Public Sub New(User As String, Password As String, Server As String, Port As Integer, SSL As Boolean)
    m_credential = New clsPop3Credential(User, Password, Server, Port, SSL)
  End Sub

  ''' <summary>
  ''' Either returns True or throws. On any connection or TLS failure, the TCP client is closed
  ''' before the exception is rethrown.
  ''' </summary>
  Private Function GetClientSocket() As Boolean
    m_socket = Nothing

    Try
      TCP1 = New System.Net.Sockets.TcpClient(m_credential.Server, m_credential.Port)

      If TCP1.Connected Then
        If m_credential.SSL Then
          ' Passing the server name sets the host name that the server certificate is checked
          ' against during the handshake.
          m_socket = New System.Net.Security.SslStream(TCP1.GetStream, False)
          CType(m_socket, System.Net.Security.SslStream).AuthenticateAsClient(m_credential.Server)
        Else
          m_socket = TCP1.GetStream
        End If
        Reader = New IO.StreamReader(m_socket, System.Text.Encoding.ASCII)
      End If
    Catch ex As Exception
      m_socket = Nothing
      If TCP1 IsNot Nothing Then TCP1.Close()
      Throw New Exception(ex.Message)
    End Try

    If m_socket Is Nothing Then
      Throw New Exception("Error connecting to " & m_credential.Server)
    End If

    MAX_BUFFER = TCP1.ReceiveBufferSize

    Return True
  End Function

  Public Sub Send(strData As String)
    If m_socket Is Nothing Then
      Throw New Exception("Pop3 connection is closed")
    End If

    Try
      Dim r() As Byte = System.Text.Encoding.ASCII.GetBytes(strData & vbCrLf)
      m_socket.Write(r, 0, r.Length)
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try
  End Sub

  Private Function GetPop3String() As String
    If m_socket Is Nothing Then
      Throw New Exception("Connection to POP3 server is closed")
    End If

    Dim strData As String = ""

    Try
      strData = Reader.ReadLine()
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try

    Return strData
  End Function

  Private Function Login() As Boolean
    Send("user " + m_credential.User)

    ' The check ignores case, so "+ok" is also accepted.
    If Not GetPop3String.StartsWith("+OK", StringComparison.CurrentCultureIgnoreCase) Then
      Throw New Exception("Username not accepted")
    End If

    Send("pass " + m_credential.Pass)

    If Not GetPop3String.StartsWith("+OK", StringComparison.CurrentCultureIgnoreCase) Then
      Throw New Exception("login/password not accepted")
    End If
    Return True
  End Function

  ''' <summary>
  ''' A STAT reply of "+OK 3 1200" yields 3. The pattern requires whitespace and more text after the
  ''' count. Any reply that does not match, including "-ERR", gives 0.
  ''' </summary>
  Public Function MessageCount() As Long
    Dim strData As String
    Dim m As System.Text.RegularExpressions.Match

    If m_socket Is Nothing Then
      Throw New Exception("Pop3 server not connected")
    End If

    Send("stat")

    MessageCount = 0
    strData = GetPop3String()

    m = System.Text.RegularExpressions.Regex.Match(strData, "^.*\+OK[ |\t]+([0-9]+)[ |\t]+.*$")

    If m.Success Then
      ' Replacing the whole line with capture group 1 leaves only the digits of the count.
      MessageCount = Long.Parse(System.Text.RegularExpressions.Regex.Replace(strData.Replace(vbCrLf, ""), "^.*\+OK[ |\t]+([0-9]+)[ |\t]+.*$", "$1"))
    End If
  End Function

  ''' <summary>
  ''' Errors while sending QUIT are ignored. Clearing the stream makes any later Send throw
  ''' "connection is closed".
  ''' </summary>
  Public Sub CloseConnection()
    Try
      If m_socket IsNot Nothing Then
        Send("quit")
      End If
    Catch ex As Exception
    End Try
    m_socket = Nothing
    If TCP1 IsNot Nothing Then TCP1.Close()
  End Sub

  ''' <summary>
  ''' Uses the position last set by NextEmail. Any reply line that contains "+OK" counts as success.
  ''' </summary>
  Public Function DeleteEmail() As Boolean
    DeleteEmail = False
    Send("dele " & m_inboxPosition)

    Dim s As String = GetPop3String()
    Dim m As System.Text.RegularExpressions.Match = _
        System.Text.RegularExpressions.Regex.Match(s, "^.*\+OK.*$")

    If m.Success Then
      DeleteEmail = True
    End If
  End Function

  ''' <summary>
  ''' Each message is first selected with a headers-only fetch so that DeleteEmail targets it. Any
  ''' exception is logged and the function then returns the default False.
  ''' </summary>
  Public Function DeleteAllEmail() As Boolean
    If m_socket Is Nothing Then
      Throw New Exception("Connection to POP3 server is closed")
    End If

    Try
      Dim MsgCount As Integer = MessageCount()

      For i As Integer = 1 To MsgCount
        If NextEmail(True, i) Then
          DeleteEmail()
          RaiseEvent Progress("Deleting message", i)
        End If
      Next

      Return True
    Catch ex As Exception
      cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
    End Try

  End Function

  Private WithEvents mvarMessageData As clsPop3MessageDataWithSSL

  ''' <summary>
  ''' Without a direct request, reading continues after the last position: after message 3, it sends
  ''' LIST 4. A direct request for message 7 sends LIST 7 and then resets the marker.
  ''' </summary>
  Public Function NextEmail(HeaderOnly As Boolean) As Boolean
    Dim strData As String
    Dim intMsgSize As Long
    Dim Index As Long

    mvarMessageData = Nothing

    If m_directPosition = -1 Then
      If m_inboxPosition = 0 Then
        Index = 1
      Else
        Index = m_inboxPosition + 1
      End If
    Else
      Index = m_directPosition + 1
      m_directPosition = -1
    End If

    Send("list " + Index.ToString)

    Do
      strData = GetPop3String()

      ' In Visual Basic, a Nothing string compares equal to "", so end of stream also returns
      ' False. m_inboxPosition then stays unchanged.
      If strData = "" OrElse strData.StartsWith("-ERR", StringComparison.CurrentCultureIgnoreCase) Then
        Return False
      ElseIf strData.StartsWith("+OK", StringComparison.CurrentCultureIgnoreCase) Then
        m_inboxPosition = Index

        ' "+OK 4 1532" splits into three parts, and part 2, "1532", is taken as the size. A
        ' missing or non-numeric size falls back to 0.
        Dim arrResults() As String = strData.Split(vbCr)(0).Split(" ")

        Try
          intMsgSize = Long.Parse(arrResults(2))
        Catch e As Exception
          intMsgSize = 0

        End Try

        mvarMessageData = New clsPop3MessageDataWithSSL(m_inboxPosition, intMsgSize, m_socket, HeaderOnly, MAX_BUFFER)

        Return True
      End If
    Loop Until strData = ""

  End Function

  ''' <summary>
  ''' MsgNum 0 sets the marker to -1, which counts as no direct request, so the next sequential
  ''' message is read instead.
  ''' </summary>
  Public Function NextEmail(HeaderOnly As Boolean, MsgNum As Long) As Boolean
    If MsgNum >= 0 Then
      m_directPosition = MsgNum - 1
      Return NextEmail(HeaderOnly)
    Else
      Throw New Exception("Tried to retrieve email item < zero")
    End If
  End Function

  Public Function OpenInbox() As Boolean
    Try
      If GetClientSocket() Then
        ' The greeting must be read before Login sends USER, otherwise Login would read the
        ' greeting as the USER reply.
        If Not GetPop3String.StartsWith("+OK", StringComparison.CurrentCultureIgnoreCase) Then
          Throw New Exception("Invalid initial POP3 response")
        End If
        Return Login()
      Else
        Return False
      End If
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try
  End Function


End Class
End Namespace
