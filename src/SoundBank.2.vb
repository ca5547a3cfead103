' Names a list of SoundItem entries; both constructors start Items as an empty list, not Nothing.
Imports System.Collections.Generic

Public Class SoundBank
    Public Property Name As String
    Public Property Items As List(Of SoundItem)

    Sub New()
        Me.Name = ""
        Me.Items = New List(Of SoundItem)
    End Sub

    Sub New(name As String)
        Me.Name = name
        Me.Items = New List(Of SoundItem)
    End Sub
End Class
