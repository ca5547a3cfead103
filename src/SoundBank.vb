''' <summary>
''' Groups SoundItem objects under a name, and both constructors start with an empty Items list.
''' </summary>
Public Class SoundBank
    Public Property Name As String = ""
    Public Property Items As New List(Of SoundItem)
    Public Sub New()
    End Sub
    Public Sub New(name As String)
        Me.Name = name
    End Sub
End Class
