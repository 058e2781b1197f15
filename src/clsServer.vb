' Holds one mail server account and converts it to and from a small XML block with the matching
' tag names. CreateFromXML first calls Clear and then fills each field from its tag. DataAsXML
' writes the same fields back inside a Server element. The user name and password are decrypted on
' load and encrypted on save, using the helpers in Globals. clsServers creates these objects,
' stores them by ID and calls both methods when it loads and saves the servers file.
Imports System.Reflection
Imports LibLorbeto
Imports LibLorbetoWin
Imports LibLorbetoWin.Globals

Public Class clsServer
    Private cXml As New XMLClasses.clsXml

    ''' <summary>
    ''' A value of zero or less means no ID has been assigned yet; clsServers.AddReplace then
    ''' assigns one, and clsServers.ServerByTitle returns -1 here when no server matches.
    ''' </summary>
    Public ID As Integer = 0
    Private mvarTitle As String = ""
    Public Address As String = ""
    Public Port As Integer = 0
    Public Username As String = ""
    Public Password As String = ""
    ' Some servers require authorisation before allowing sending of mail. My current ISP servers need this, hotmail
    ' and gmail don't
    Public AuthorisationRqd As Boolean
    Public SSLRqd As Boolean
    ' Should this message be deleted from the server when I download it
    Public DeleteOnRetrieve As Boolean
    ' Gmail still has the last parameter of the LIST command as the number of elements, while everyone else
    ' stopped doing that. Which makes for funny logic. To combat this, I count how many elements there are, so
    ' that you can tell the software when to stop counting
    Public StopAtLast As Boolean

    ''' <summary>
    ''' Leaves every field at its default value, so ID is 0 and Title is empty. LoadServers uses
    ''' this constructor before CreateFromXML fills the fields.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Property Title() As String
        Get
            Title = mvarTitle
        End Get
        Set(ByVal value As String)
            mvarTitle = value
        End Set
    End Property

    ''' <summary>
    ''' For Title "Home" and Username "user1" this returns "Home (user1)". If Username is blank or
    ''' only spaces, it returns just "Home".
    ''' </summary>
    Public ReadOnly Property TitleAndUser() As String
        Get
            If Username.Trim = "" Then
                Return mvarTitle
            Else
                Return mvarTitle & " (" & Username & ")"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Resets the fields before a load, so a tag that is missing or fails to parse does not keep a
    ''' value from an earlier use of the same object.
    ''' </summary>
    Private Sub Clear()

        ' STYLE:    ANALYSED OK     13 JUNE 2006
        DeleteOnRetrieve = False
        ID = 0
        Me.Title = ""
        Address = ""
        Port = 0
        Username = ""
        Password = ""
        AuthorisationRqd = False
        SSLRqd = False

    End Sub

    ''' <summary>
    ''' ID and Title stay at 0 and empty, so a server built this way gets a generated ID when it is
    ''' passed to AddReplace.
    ''' </summary>
    Public Sub New(ByVal strAddress As String, ByVal intPort As Integer)

        ' STYLE:    ANALYSED OK     13 JUNE 2006
        Address = strAddress
        Port = intPort
        AuthorisationRqd = False
        SSLRqd = False

    End Sub

    Public Sub New(ByVal strAddress As String, ByVal intPort As Integer, _
            ByVal bAuthorisation As Boolean)

        ' STYLE:    ANALYSED OK     13 JUNE 2006
        Address = strAddress
        Port = intPort
        AuthorisationRqd = bAuthorisation
        SSLRqd = False

    End Sub

    Public Sub New(ByVal strAddress As String, ByVal intPort As Integer, _
        ByVal bAuthorisation As Boolean, ByVal UsesSSL As Boolean)

        ' STYLE:    ANALYSED OK     13 JUNE 2006
        Address = strAddress
        Port = intPort
        AuthorisationRqd = bAuthorisation
        SSLRqd = UsesSSL

    End Sub

    ''' <summary>
    ''' Returns True only if every extraction finished without an exception. When one throws, the
    ''' fields read before it keep their new values and the rest keep the values set by Clear.
    ''' </summary>
    Public Function CreateFromXML(ByVal XMLData As String) As Boolean

        ' STYLE:    ANALYSED OK     13 JUNE 2006

        CreateFromXML = False

        Call Clear()

        Try

            Address = cXml.ExtractString(XMLData, "<Address>", "</Address>")
            Me.Title = cXml.ExtractString(XMLData, "<Title>", "</Title>")
            Port = cXml.ExtractInt(XMLData, "<Port>", "</Port>")
            ID = cXml.ExtractInt(XMLData, "<ID>", "</ID>")
            AuthorisationRqd = cXml.ExtractBool(XMLData, "<AuthorisationRqd>", "</AuthorisationRqd>")
            DeleteOnRetrieve = cXml.ExtractBool(XMLData, "<DeleteOnRetrieve>", "</DeleteOnRetrieve>")
            StopAtLast = cXml.ExtractBool(XMLData, "<StopAtLast>", "</StopAtLast>")
            SSLRqd = cXml.ExtractBool(XMLData, "<SSLRqd>", "</SSLRqd>")

            ' The user name is stored in encrypted form, so the tag's text is decrypted before it
            ' is assigned.
            Username = Globals.cDecrypt.DecryptWithUnwrap(cXml.ExtractString(XMLData, "<Username>", "</Username>"))
            ' PasswordV2 is read first, using the W decrypt routine. If that gives an empty
            ' string, the password is read from the older Password tag instead. Because DataAsXML
            ' writes only PasswordV2, the next save stores the password in the newer form.
            Password = Globals.cDecrypt.DecryptWithUnwrapW(cXml.ExtractString(XMLData, "<PasswordV2>", "</PasswordV2>"))
            If Password = "" Then
                Password = Globals.cDecrypt.DecryptWithUnwrap(cXml.ExtractString(XMLData, "<Password>", "</Password>"))
            End If


            CreateFromXML = True

        Catch ex As Exception

            ' The exception is logged and the function returns False. Callers can see the failure
            ' only through that return value.
            Globals.cLog.AddAction(ex, MethodBase.GetCurrentMethod)

        End Try

    End Function

    ''' <summary>
    ''' Each field is written on its own line with two tabs of indent, inside a tab-indented Server
    ''' element. LoadServers finds these blocks by searching for "&lt;SERVER&gt;" without regard to
    ''' case.
    ''' </summary>
    Public Function DataAsXML() As String

        Dim ReturnString As System.Text.StringBuilder = New System.Text.StringBuilder()

        ReturnString.AppendLine(vbTab & "<Server>")

        Try

            Dim workString As String

            workString = vbTab & vbTab & cXml.EncloseInt(ID, "<ID>", "</ID>")
            ReturnString.AppendLine(workString)

            workString = vbTab & vbTab & cXml.EncloseString(Address, "<Address>", "</Address>")
            ReturnString.AppendLine(workString)

            workString = vbTab & vbTab & cXml.EncloseString(Me.Title, "<Title>", "</Title>")
            ReturnString.AppendLine(workString)

            workString = vbTab & vbTab & cXml.EncloseInt(Port, "<Port>", "</Port>")
            ReturnString.AppendLine(workString)

            workString = vbTab & vbTab & cXml.EncloseBool(AuthorisationRqd, "<AuthorisationRqd>", "</AuthorisationRqd>")
            ReturnString.AppendLine(workString)

            workString = vbTab & vbTab & cXml.EncloseBool(DeleteOnRetrieve, "<DeleteOnRetrieve>", "</DeleteOnRetrieve>")
            ReturnString.AppendLine(workString)

            workString = vbTab & vbTab & cXml.EncloseBool(StopAtLast, "<StopAtLast>", "</StopAtLast>")
            ReturnString.AppendLine(workString)

            workString = vbTab & vbTab & cXml.EncloseBool(SSLRqd, "<SSLRqd>", "</SSLRqd>")
            ReturnString.AppendLine(workString)


            ' The inner Try lets an encryption failure drop only the user name and password lines.
            ' The block is still closed, because the outer code then appends the closing tag.
            Try

                '''''' Encrypted Passwords and Usernames

                workString = vbTab & vbTab & cXml.EncloseString(cEncrypt.EncryptThenWrap(Username), "<Username>", "</Username>")
                ReturnString.AppendLine(workString)
                workString = vbTab & vbTab & cXml.EncloseString(cEncrypt.EncryptThenWrapW(Password), "<PasswordV2>", "</PasswordV2>")
                ReturnString.AppendLine(workString)

            Catch ex As Exception

                Globals.cLog.AddAction(ex, MethodBase.GetCurrentMethod)

            End Try

        Catch ex As Exception

            Globals.cLog.AddAction(ex, MethodBase.GetCurrentMethod)

        End Try

        ' This runs after both catch blocks, so the element is always closed even when a field
        ' could not be written.
        ReturnString.Append(vbTab & "</Server>")

        Return ReturnString.ToString()

    End Function
End Class
