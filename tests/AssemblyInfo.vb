' The tests share the process's ZONEDIAL_DB setting and the web host, so they run one at a time,
' the mail tests first.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
<Assembly: TestCollectionOrderer("WebLink.Tests.MailTestsFirst", "WebLink.Tests")>

''' <summary>
''' Under Mono, once System.Web has read its own configuration (HttpUtility does), SmtpClient no
''' longer finds the test's mail settings, so the mail tests go before the others. The web host
''' reads them from Web.config.
''' </summary>
Public Class MailTestsFirst
    Implements ITestCollectionOrderer

    Public Function OrderTestCollections(ByVal collections As IEnumerable(Of Xunit.Abstractions.ITestCollection)) As IEnumerable(Of Xunit.Abstractions.ITestCollection) _
        Implements ITestCollectionOrderer.OrderTestCollections
        Return collections.OrderBy(Function(c) If(c.DisplayName.EndsWith(".MailTests"), 0, 1))
    End Function
End Class
