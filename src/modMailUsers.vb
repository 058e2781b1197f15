' Holds a display name and email address for mail senders and recipients, and turns them into a
' System.Net.Mail MailAddress; the two subclasses differ only in their constructors.
Imports System.Net.Mail

Public MustInherit Class clsMailUser
    Public Name As String = ""
    Public Email As String = ""

    ''' <summary>
    ''' Throws when Email is empty; an empty Name yields an address with no display name.
    ''' </summary>
    Public Function MailAddress() As MailAddress
        If Email = "" Then
            Throw New Exception("Email address not set in MailAddress")
        Else
            If Name = "" Then
                Return New MailAddress(Email)
            Else
                Return New MailAddress(Email, Name)
            End If
        End If
    End Function

    Public Sub Clear()
        Name = ""
        Email = ""
    End Sub
End Class

Public Class clsRecipient
    Inherits clsMailUser

    ''' <summary>
    ''' The one-argument form leaves Name empty, so MailAddress returns the bare address.
    ''' </summary>
    Public Sub New(RecipientEmail As String)
        Name = ""
        Email = RecipientEmail
    End Sub

    Public Sub New(RecipientEmail As String, RecipientName As String)
        Name = RecipientName
        Email = RecipientEmail
    End Sub
End Class

Public Class clsSender
    Inherits clsMailUser

    Public Sub New(SenderEmail As String)
        Name = ""
        Email = SenderEmail
    End Sub

    Public Sub New(SenderEmail As String, SenderName As String)
        Name = SenderName
        Email = SenderEmail
    End Sub
End Class
