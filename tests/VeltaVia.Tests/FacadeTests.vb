''' <summary>The facade CveltaVia, created after the sign-in as the add-in creates it, and a case job run through it.</summary>
<Collection("ES database")>
Public Class FacadeTests
    Private ReadOnly db As EsDatabase

    Public Sub New(db As EsDatabase)
        Me.db = db
    End Sub

    ''' <summary>A new case of the user's template runs until the facade calls the host: the operator (g_oOperator) and
    ''' the client events, which the add-in hands in (issue 23), stand before cESM.CaseNew.</summary>
    <Fact>
    Public Sub NewCaseOfTheUsersTemplateStopsAtTheHostOperator()
        Dim st As CESTypeConnState = DocumentDialogTests.SignIn(db)
        Dim table As ESRtTable = Nothing
        Dim tmp As cTmp = db.NewTemplate(st, table)
        gModule.g_oEMnew = New cESM()
        gModule.g_oEMnew.Connect(st, "", db.Unique("local"))
        Dim facade As New CveltaVia()

        Dim ex = Assert.Throws(Of NullReferenceException)(Sub() facade.NewCase(tmp.RtId, tmp.Name, True, "", False, False, "", Nothing, 0))
        ' A late-bound call on the absent host object, from the facade's own job.
        Assert.Contains("LateCall", ex.StackTrace)
        Assert.Contains("CveltaVia.NewCase", ex.StackTrace)
    End Sub
End Class
