''' <summary>
''' Pairs a display name with a tag string. ToString returns the name, so a list or combo box that
''' shows items by ToString displays the name.
''' </summary>
Public Class ComboListItem
    Private fName As String
    Private fTag As String
    Sub New(ByVal name As String, ByVal tag As String)

        fName = name
        fTag = tag
    End Sub
    ReadOnly Property Name() As String
        Get
            Return fName
        End Get
    End Property
    ReadOnly Property Tag() As String
        Get
            Return fTag
        End Get
    End Property
    Public Overrides Function ToString() As String
        Return fName
    End Function
End Class
