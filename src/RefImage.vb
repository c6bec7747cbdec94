''' <summary>
''' Serializable pair that stores an image as a string under a key.
''' </summary>
<Serializable>
Public Class RefImage
    Public Key As String
    Public Image64 As String
End Class
