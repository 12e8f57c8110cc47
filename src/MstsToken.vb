''' <summary>
''' A block's name and tag as the token table knows them, with its id. Readers of the binary forms
''' also keep where the block starts and the length its header gives.
''' </summary>
Public Class MstsToken
    Private fName As String
    Private fId As UInteger
    Public Tag As String
    Public Offset As Long
    Public Length As UInteger

    Public Sub New(ByVal aName As String, ByVal aTag As String, ByVal anId As UInteger)
        fName = aName
        Tag = aTag
        fId = anId
    End Sub

    Public Sub New(ByVal aName As String, ByVal aTag As String, ByVal anId As UInteger, ByVal anOffset As Long, ByVal aLength As UInteger)
        Me.New(aName, aTag, anId)
        Offset = anOffset
        Length = aLength
    End Sub

    Public ReadOnly Property Name() As String
        Get
            Return fName
        End Get
    End Property

    Public ReadOnly Property ID() As UInteger
        Get
            Return fId
        End Get
    End Property
End Class
