Imports JalbeLia
Imports Microsoft.Office.Core
Imports Xunit

''' <summary>
''' The template jobs through the add-in as the host started it, behind the sign-in: a new template that the desktop
''' client asks of the add-in's operator.
''' </summary>
<Collection("ES database")>
Public Class TemplateTests
    Implements IDisposable
    Private ReadOnly signedIn As AddinTests

    Public Sub New(db As ES_Tests.EsDatabase)
        signedIn = New AddinTests(db)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        signedIn.Dispose()
    End Sub

    ''' <summary>The client's new template (JalbeLiaOperator.TmpNew) reaches the facade's CveltaVia.TmpNew, which hands
    ''' CMControl's new-template dialog the sheet names of a hidden string: the job stops there, before the dialog.</summary>
    <Fact>
    Public Sub ANewTemplateStopsAtTheHiddenSheetNames()
        Dim addIn As COMAddIn = Nothing
        Dim xl = AddinTests.StartHost(addIn)
        Dim st As CESTypeConnState
        Dim client = signedIn.SignIn(CType(addIn.Instance, Connect), st)
        Dim ex = Assert.Throws(Of NotSupportedException)(Sub() CType(client.ExcelOpt, JalbeLiaOperator).TmpNew())
        Assert.Contains("hidden string 349582 (EncodedStrings.GetString)", ex.Message)
    End Sub
End Class
