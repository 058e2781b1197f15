' Keeps clsServer objects in a Collection whose key is the string form of each server's ID.
' LoadServers reads the file named in the constructor and splits it into server blocks. It builds
' each block with clsServer.CreateFromXML and then stores it through AddReplace. SaveServers
' writes each server's DataAsXML back into that file between SERVERS tags. AddReplace also gives a
' random unused ID to any server whose ID is not yet set, and the default property and
' ServerByTitle look servers up by ID or by title.
Imports LibLorbeto
Imports LibLorbetoWin
Imports LibLorbetoWin.Globals
Imports System.Reflection

Public Class clsServers
    Implements System.Collections.IEnumerable

    Private cXml As New XMLClasses.clsXml

    ''' <summary>
    ''' Each key is CStr(ID). Replacing an entry removes it and adds it again, so the replacement
    ''' moves to the end of the enumeration order.
    ''' </summary>
    Private colServers As New Collection
    Private ServersFile As String

    ''' <summary>
    ''' Returns the live collection itself, so any change made through it changes this object.
    ''' </summary>
    Public ReadOnly Property Servers() As Collection
        Get
            Return colServers
        End Get
    End Property

    ReadOnly Property CurrentServersFile() As String
        Get
            Return ServersFile
        End Get
    End Property

    ' The file to store or load the servers from on loading and unloading of the program
    Public Sub New(ByVal Filename As String)

        ' STYLE:    ANALYSED OK     13 JUNE 2006
        ServersFile = Filename

    End Sub

    Public Sub Clear()

        ' STYLE:    ANALYSED OK     13 JUNE 2006
        colServers.Clear()

    End Sub

    ' returns whether the ID of the server is loaded
    Public Function Contains(ByVal ID As String) As Boolean

        ' STYLE:    ANALYSED OK     26 JUNE 2006
        Return colServers.Contains(ID)

    End Function

    ''' <summary>
    ''' Clears the collection first, so a load that fails partway leaves only the servers added
    ''' before the failure. It returns False if an exception occurs or AddReplace fails.
    ''' </summary>
    Public Function LoadServers() As Boolean

        ' STYLE:    ANALYSED OK     26 JUNE 2006
        Dim workstring As String
        Dim ServerBlocks() As String
        Dim ServerIndex As Integer
        Dim ServerInstance As clsServer

        LoadServers = False

        Try

            Clear()

            workstring = ""
            ReDim ServerBlocks(1)

            cFile.ReadUnicodeForced(ServersFile, workstring)

            cXml.ExtractXMLArray(workstring, "<SERVERS>", "</SERVERS>", "</SERVER>", ServerBlocks)

            For ServerIndex = 0 To UBound(ServerBlocks)

                ' CompareMethod.Text makes the match ignore case, so the "<Server>" tag written by
                ' DataAsXML is found. A block without that tag is skipped.
                If InStr(1, ServerBlocks(ServerIndex), "<SERVER>", CompareMethod.Text) > 0 Then

                    ServerInstance = New clsServer
                    ' The result of CreateFromXML is not checked, so a block that fails partway is
                    ' still stored with the fields that were read.
                    ServerInstance.CreateFromXML(ServerBlocks(ServerIndex))

                    If ServerInstance.Title.Trim = "" Then ServerInstance.Title = ServerInstance.Address

                    ' An ID read from the file is kept. If two blocks share an ID, the later block
                    ' replaces the earlier one.
                    If Not AddReplace(ServerInstance) Then
                        LoadServers = False
                        cLog.AddAction("Unable to add Server " + ServerInstance.Title + " to project.")
                        Exit Function
                    End If

                End If

            Next 'ServerIndex

            Erase ServerBlocks

            LoadServers = True

        Catch ex As Exception

            cLog.AddAction(ex, MethodBase.GetCurrentMethod)

        End Try

    End Function

    ''' <summary>
    ''' Rewrites the whole file from the collection in enumeration order. It returns False only if
    ''' building or writing the text throws.
    ''' </summary>
    Public Function SaveServers() As Boolean

        ' STYLE:    ANALYSED OK     26 JUNE 2006
        Dim ServerInstance As clsServer

        SaveServers = False

        Try

            Dim ReturnString As System.Text.StringBuilder = New System.Text.StringBuilder()

            ReturnString.AppendLine(vbTab & "<SERVERS>")

            For Each ServerInstance In colServers

                ReturnString.AppendLine(ServerInstance.DataAsXML())

            Next

            ReturnString.AppendLine(vbTab & "</SERVERS>")

            cFile.WriteUnicodeForced(ServersFile, ReturnString.ToString())

            SaveServers = True

        Catch ex As Exception

            cLog.AddAction(ex, MethodBase.GetCurrentMethod)

        End Try

    End Function

    ''' <summary>
    ''' The integer ID is turned into a string so that the Collection looks up the key; an Integer
    ''' argument would select by 1-based position instead. An unknown ID returns a new, unstored
    ''' server with Title "Unknown" and ID 0.
    ''' </summary>
    Default Public ReadOnly Property Server(ByVal ID As Integer) As clsServer
        ' STYLE:    ANALYSED OK     26 JUNE 2006
        Get
            Dim strID As String = CStr(ID)
            If colServers.Contains(strID) Then
                Return CType(colServers(strID), clsServer)
            Else
                Server = New clsServer
                Server.Title = "Unknown"
            End If
        End Get
    End Property

    ''' <summary>
    ''' ByRef together with the ID assignment means the caller's object receives any newly generated
    ''' ID.
    ''' </summary>
    Public Function AddReplace(ByRef cServer As clsServer) As Boolean

        ' STYLE:    ANALYSED OK     26 JUNE 2006
        AddReplace = False

        Try

            If cServer.ID <= 0 Then cServer.ID = GenID()

            Dim IDstring As String

            IDstring = CStr(cServer.ID)

            ' The old entry must be removed first, because Collection.Add throws when the key
            ' already exists.
            If colServers.Contains(IDstring) Then colServers.Remove(IDstring)
            colServers.Add(cServer, IDstring)

            AddReplace = True

        Catch ex As Exception

            cLog.AddAction(ex, MethodBase.GetCurrentMethod)

        End Try

    End Function

    ''' <summary>
    ''' Returns True whether or not the ID was present.
    ''' </summary>
    Public Function Delete(ByVal ID As Integer) As Boolean

        ' STYLE:    ANALYSED OK     26 JUNE 2006
        Dim IDstring As String

        IDstring = CStr(ID)

        If colServers.Contains(IDstring) Then colServers.Remove(IDstring)

        Delete = True

    End Function

    ' Brings back a server as defined by its title for when we are matching bounces with original server
    ' which should normally be unique on the machine, unless they have redefined which port the mail retrieval
    ' for an account is done via
    Public Function ServerByTitle(ByVal Title As String) As clsServer

        ' The comparison ignores case, and the first match in enumeration order is returned. For
        ' example, "home" matches "Home". When nothing matches, the result is a new server with ID
        ' -1.
        Dim blnFound As Boolean = False
        Dim Item As clsServer

        ServerByTitle = New clsServer
        For Each Item In colServers
            If Item.Title.ToLower = Title.ToLower Then
                ServerByTitle = Item
                blnFound = True
                Exit For
            End If
        Next

        If Not blnFound Then ServerByTitle.ID = -1

    End Function

    ''' <summary>
    ''' Random.Next(1, 500) returns a value from 1 to 499. The loop retries until it finds a value
    ''' that is not already used as a key.
    ''' </summary>
    Private Function GenID() As Integer

        ' STYLE:    ANALYSED OK     26 JUNE 2006
        Dim RND As New Random()
        Dim intID As Integer
        Dim IDString As String

        Do
            intID = RND.Next(1, 500)
            IDString = CStr(intID)
        Loop Until Not colServers.Contains(IDString)

        GenID = intID

    End Function

    ''' <summary>
    ''' Enumerates the clsServer objects in the collection's order, which lets callers loop over
    ''' this object with For Each.
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return colServers.GetEnumerator
    End Function

End Class
