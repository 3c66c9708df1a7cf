''' <summary>
''' Holds one answered form as public fields: its text, whether a copy is wanted, and the recipient
''' address and subject.
''' </summary>
Public Class FormAnswered
    Public fsubText As String
    Public fWantsCopy As Boolean
    Public fEmailToAddress As String
    Public fEmailSubject As String
End Class
