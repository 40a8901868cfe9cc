' Stand-in for the host server's object-store API (AZDBQuery): the session of one discipline.
Public Class AZQApplicationSession
    Public Property Discipline As String
End Class
