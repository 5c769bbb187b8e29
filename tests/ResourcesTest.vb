Imports Xunit

Public Class ResourcesTest

    ''' <summary>
    ''' The disclaimer shows this text.
    ''' </summary>
    <Fact>
    Public Sub theTermsOfUseComeOutOfMyResourcesAsText()
        Dim terms = System.Text.Encoding.UTF8.GetString(RalbeRa.My.Resources.Nutzungsbedingungen)

        Assert.StartsWith("Nutzungsbedingungen", terms)
    End Sub
End Class
