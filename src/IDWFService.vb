Imports AZDBQuery

''' <summary>
''' The class the server calls: one Sub a job, each on the selected object with the session's
''' arguments. What a job throws reaches the server.
''' </summary>
Public Class IDWFService

    Public Sub ReleaseDataVisible(ByRef self As AZQObject, ByRef server As AZQGlobals, ByRef args As System.Array)
        Using job As New ReleaseDataVisible(self, server, args)
            job.Release()
        End Using
    End Sub

    Public Sub ReleaseObjectOnly(ByRef self As AZQObject, ByRef server As AZQGlobals, ByRef args As System.Array)
        Using job As New ReleaseObjectOnly(self, server, args)
            job.Release()
        End Using
    End Sub

    ''' <summary>
    ''' Auto retrieve when args is Nothing or has one element, correlated retrieve when it has a
    ''' source list and a target list.
    ''' </summary>
    Public Sub RetrieveAllData(ByRef self As AZQObject, ByRef server As AZQGlobals, ByRef args As System.Array)
        Using job As New RetrieveAllData(self, server, args)
            job.RetrieveData()
        End Using
    End Sub
End Class
