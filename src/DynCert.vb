' Models a certificate block named "cert" holding three string children, key, owner and email,
' each wrapped in its own small parameter class. Reading walks the child tokens in whatever order
' they appear, while writing always emits key, owner, email in that order. Define builds the three
' children directly from strings instead of from a stream.
Imports System.IO
Public Class DynCert
    Inherits MstsParameter
    Public certKey As New DynCertKey
    Public certOwner As New DynCertOwner
    Public certEmail As New DynCertEmail
    Public Sub New()
        MyBase.New("cert")
    End Sub
    Public Sub Define(ByVal key As String, ByVal owner As String, ByVal email As String)
        ' Each child is replaced with a new object rather than updated, so references held to the
        ' old children stop following this certificate.
        certKey = New DynCertKey
        certKey.key.value = key
        certOwner = New DynCertOwner
        certOwner.owner.value = owner
        certEmail = New DynCertEmail
        certEmail.email.value = email

    End Sub

    Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
        ' Loops until the reader reports the end of this block; a repeated child reads into the
        ' same object, so its last occurrence wins.
        While Not stream.IsAtEnd(Me.Token)
            Dim t1 As MstsToken = stream.PeekStart()
            Select Case t1.Name
                Case "key"
                    certKey.ReadFromStream(t1, stream)
                Case "owner"
                    certOwner.ReadFromStream(t1, stream)
                Case "email"
                    certEmail.ReadFromStream(t1, stream)
                Case Else
                    ' An unknown child stops the loop, leaving any later children unread.
                    ParserUnexpectedChild(t1, stream)
                    Exit Sub
            End Select

        End While

    End Sub
    Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
        certKey.WriteToStream(stream, indent)
        certOwner.WriteToStream(stream, indent)
        certEmail.WriteToStream(stream, indent)
    End Sub
    Public Overrides Function HasContent() As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Each leaf class holds one MstsString and reads and writes only that string as its content;
    ''' the three differ only in tag and field name.
    ''' </summary>
    Public Class DynCertKey
        Inherits MstsParameter
        Public key As New MstsString()
        Public Sub New()
            MyBase.New("key")
        End Sub
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            ' The block's whole content is one string, read straight into key.
            stream.ReadString(key)
        End Sub
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteString(key)
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

    End Class
    Public Class DynCertOwner
        Inherits MstsParameter
        Public owner As New MstsString()
        Public Sub New()
            MyBase.New("owner")
        End Sub
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadString(owner)
        End Sub
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteString(owner)
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function
    End Class
    Public Class DynCertEmail
        Inherits MstsParameter
        Public email As New MstsString()
        Public Sub New()
            MyBase.New("email")
        End Sub
        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadString(email)
        End Sub
        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteString(email)
        End Sub
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

    End Class

End Class
